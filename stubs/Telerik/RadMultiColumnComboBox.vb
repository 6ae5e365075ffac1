' Stand-in for Telerik RadMultiColumnComboBox: a ComboBox whose EditorControl (a RadGridView) carries the columns and the sort and filter descriptors applied to the listed items.
Namespace Telerik.WinControls.UI

    Public Class RadMultiColumnComboBox
        Inherits ComboBox

        Private ReadOnly _editor As New RadGridView
        Private _source As Object

        Public Sub New()
            MyBase.New()
            AutoCompleteSource = AutoCompleteSource.ListItems
            _editor.AutoGenerateColumns = False
            AddHandler _editor.SortDescriptors.Changed, AddressOf Descriptors_Changed
            AddHandler _editor.MasterTemplate.FilterDescriptors.Changed, AddressOf Descriptors_Changed
        End Sub

        ''' <summary>The grid behind the drop-down; its descriptors sort and filter the listed items.</summary>
        Public ReadOnly Property EditorControl As RadGridView
            Get
                Return _editor
            End Get
        End Property

        Public ReadOnly Property Columns As GridViewColumnCollection
            Get
                Return _editor.Columns
            End Get
        End Property

        Public Property AutoSizeDropDownToBestFit As Boolean

        ''' <summary>The source as given; the list shows a sorted and filtered view of it when descriptors apply.</summary>
        Public Shadows Property DataSource As Object
            Get
                Return _source
            End Get
            Set(value As Object)
                _source = value
                RefreshList()
            End Set
        End Property

        Private Sub Descriptors_Changed(sender As Object, e As EventArgs)
            If _source IsNot Nothing Then RefreshList()
        End Sub

        ''' <summary>For a DataTable or DataView source, binds a new DataView carrying the descriptors' sort and filter.</summary>
        Private Sub RefreshList()
            Dim list As Object = _source
            Dim table As DataTable = TryCast(_source, DataTable)
            If TypeOf _source Is DataView Then table = DirectCast(_source, DataView).Table
            If table IsNot Nothing Then
                Dim sorts As List(Of String) = _editor.SortDescriptors.Where(Function(s) table.Columns.Contains(s.PropertyName)).Select(Function(s) s.ToSortText()).ToList()
                Dim filters As List(Of String) = _editor.MasterTemplate.FilterDescriptors.Where(Function(f) table.Columns.Contains(f.PropertyName)).Select(Function(f) f.ToFilterText()).Where(Function(t) t.Length > 0).ToList()
                If sorts.Count > 0 OrElse filters.Count > 0 Then
                    Dim view As New DataView(table)
                    If TypeOf _source Is DataView Then
                        Dim sourceView As DataView = DirectCast(_source, DataView)
                        If sourceView.RowFilter.Length > 0 Then filters.Insert(0, "(" & sourceView.RowFilter & ")")
                        If sorts.Count = 0 Then view.Sort = sourceView.Sort
                    End If
                    If sorts.Count > 0 Then view.Sort = String.Join(", ", sorts)
                    view.RowFilter = String.Join(" AND ", filters)
                    list = view
                End If
            End If
            MyBase.DataSource = list
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then _editor.Dispose()
            MyBase.Dispose(disposing)
        End Sub

    End Class

End Namespace
