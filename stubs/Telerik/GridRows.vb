' Stand-in for Telerik grid rows and cells (GridViewRowInfo, GridViewCellInfo): views on one row of a RadGridView.
Namespace Telerik.WinControls.UI

    Public Class GridViewRowInfo
        Private ReadOnly _owner As RadGridView
        Private ReadOnly _index As Integer

        Friend Sub New(owner As RadGridView, index As Integer)
            _owner = owner
            _index = index
        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property Cells As GridViewCellInfoCollection
            Get
                Return New GridViewCellInfoCollection(Me)
            End Get
        End Property

        ''' <summary>Setting it True moves the grid's current cell to this row.</summary>
        Public Property IsCurrent As Boolean
            Get
                Return _owner.CurrentRowIndex = _index
            End Get
            Set(value As Boolean)
                If value Then _owner.MakeCurrent(_index)
            End Set
        End Property

        Friend ReadOnly Property Owner As RadGridView
            Get
                Return _owner
            End Get
        End Property
    End Class

    Public Class GridViewCellInfo
        Private ReadOnly _row As GridViewRowInfo
        Private ReadOnly _fieldName As String

        Friend Sub New(row As GridViewRowInfo, fieldName As String)
            _row = row
            _fieldName = fieldName
        End Sub

        Public ReadOnly Property RowInfo As GridViewRowInfo
            Get
                Return _row
            End Get
        End Property

        ''' <summary>The field of the bound row item, or else the value of the cell in the column bound to it.</summary>
        Public Property Value As Object
            Get
                Return _row.Owner.GetCellValue(_row.Index, _fieldName)
            End Get
            Set(value As Object)
                _row.Owner.SetCellValue(_row.Index, _fieldName, value)
            End Set
        End Property
    End Class

    Public Class GridViewCellInfoCollection
        Private ReadOnly _row As GridViewRowInfo

        Friend Sub New(row As GridViewRowInfo)
            _row = row
        End Sub

        Default Public ReadOnly Property Item(fieldName As String) As GridViewCellInfo
            Get
                Return New GridViewCellInfo(_row, fieldName)
            End Get
        End Property
    End Class

    ''' <summary>The data rows of a RadGridView (the new-row line is not counted).</summary>
    Public Class GridViewRowCollection
        Implements IEnumerable(Of GridViewRowInfo)

        Private ReadOnly _owner As RadGridView

        Friend Sub New(owner As RadGridView)
            _owner = owner
        End Sub

        Public ReadOnly Property Count As Integer
            Get
                Return _owner.DataRowCount
            End Get
        End Property

        ''' <summary>
        ''' Each access builds a new GridViewRowInfo, so two reads of the same row never give the
        ''' same object, unlike Telerik, which keeps one row object per data row for as long as the
        ''' row exists.
        ''' </summary>
        Default Public ReadOnly Property Item(index As Integer) As GridViewRowInfo
            Get
                If index < 0 OrElse index >= Count Then Throw New ArgumentOutOfRangeException(NameOf(index))
                Return New GridViewRowInfo(_owner, index)
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of GridViewRowInfo) Implements IEnumerable(Of GridViewRowInfo).GetEnumerator
            Return Enumerable.Range(0, Count).Select(Function(i) New GridViewRowInfo(_owner, i)).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

End Namespace
