' Stand-in for Telerik grid support types (GridViewTemplate, GridTableElement, grid enums, event args, summary items).
Namespace Telerik.WinControls.UI

    Public Enum GridViewSelectionMode
        FullRowSelect
        CellSelect
    End Enum

    Public Enum SystemRowPosition
        Top
        Bottom
    End Enum

    ''' <summary>
    ''' Only three aggregates exist here, and UpdateFooter in RadGridView adds nothing for None,
    ''' while Telerik's enum also offers others such as Avg, Min and Max.
    ''' </summary>
    Public Enum GridAggregateFunction
        None
        Sum
        Count
    End Enum

    ''' <summary>Template settings of a RadGridView; most map onto its DataGridView.</summary>
    Public Class GridViewTemplate
        Private ReadOnly _owner As RadGridView
        Private ReadOnly _sortDescriptors As New Telerik.WinControls.Data.SortDescriptorCollection
        Private ReadOnly _filterDescriptors As New Telerik.WinControls.Data.FilterDescriptorCollection

        Friend Sub New(owner As RadGridView)
            _owner = owner
        End Sub

        Public Property AllowAddNewRow As Boolean
            Get
                Return _owner.InnerGrid.AllowUserToAddRows
            End Get
            Set(value As Boolean)
                _owner.InnerGrid.AllowUserToAddRows = value
            End Set
        End Property

        Public Property AutoGenerateColumns As Boolean
            Get
                Return _owner.InnerGrid.AutoGenerateColumns
            End Get
            Set(value As Boolean)
                _owner.InnerGrid.AutoGenerateColumns = value
            End Set
        End Property

        Public Property EnableSorting As Boolean = True
        Public Property AddNewRowPosition As SystemRowPosition = SystemRowPosition.Top
        Public Property NewRowText As String = String.Empty
        Public Property AllowCellContextMenu As Boolean = True
        Public Property AllowColumnChooser As Boolean = True

        ''' <summary>
        ''' Nothing in RadGridView reads or fills this collection, so adding a descriptor sorts
        ''' nothing and a header click leaves it empty, unlike Telerik, where the grid sorts by its
        ''' SortDescriptors and a header click updates them.
        ''' </summary>
        Public ReadOnly Property SortDescriptors As Telerik.WinControls.Data.SortDescriptorCollection
            Get
                Return _sortDescriptors
            End Get
        End Property

        Public ReadOnly Property FilterDescriptors As Telerik.WinControls.Data.FilterDescriptorCollection
            Get
                Return _filterDescriptors
            End Get
        End Property
    End Class

    ''' <summary>Row and header metrics of a RadGridView, applied to its DataGridView.</summary>
    Public Class GridTableElement
        Private ReadOnly _owner As RadGridView
        Private _alternatingRowColor As Color = Color.FromArgb(241, 245, 250)

        Friend Sub New(owner As RadGridView)
            _owner = owner
        End Sub

        Public Property RowHeight As Integer
            Get
                Return _owner.InnerGrid.RowTemplate.Height
            End Get
            Set(value As Integer)
                Dim grid As DataGridView = _owner.InnerGrid
                value = Math.Min(65535, Math.Max(3, value))
                grid.RowTemplate.Height = value
                For Each row As DataGridViewRow In grid.Rows
                    row.Height = value
                Next
            End Set
        End Property

        Public Property TableHeaderHeight As Integer
            Get
                Return _owner.InnerGrid.ColumnHeadersHeight
            End Get
            Set(value As Integer)
                _owner.InnerGrid.ColumnHeadersHeight = Math.Min(32768, Math.Max(4, value))
            End Set
        End Property

        ''' <summary>0 hides the row headers.</summary>
        Public Property RowHeaderColumnWidth As Integer
            Get
                Return If(_owner.InnerGrid.RowHeadersVisible, _owner.InnerGrid.RowHeadersWidth, 0)
            End Get
            Set(value As Integer)
                _owner.InnerGrid.RowHeadersVisible = value > 0
                If value > 0 Then _owner.InnerGrid.RowHeadersWidth = Math.Max(4, value)
            End Set
        End Property

        Public Property AlternatingRowColor As Color
            Get
                Return _alternatingRowColor
            End Get
            Set(value As Color)
                _alternatingRowColor = value
                _owner.ApplyAlternatingColor()
            End Set
        End Property
    End Class

    Public Class GridViewCellEventArgs
        Inherits EventArgs

        Private ReadOnly _row As GridViewRowInfo
        Private ReadOnly _column As GridViewColumn

        Public Sub New(row As GridViewRowInfo, column As GridViewColumn)
            _row = row
            _column = column
        End Sub

        Public ReadOnly Property Row As GridViewRowInfo
            Get
                Return _row
            End Get
        End Property

        Public ReadOnly Property Column As GridViewColumn
            Get
                Return _column
            End Get
        End Property
    End Class

    Public Delegate Sub GridViewCellEventHandler(sender As Object, e As GridViewCellEventArgs)

    ''' <summary>Raised before a header click sorts: PropertyName is the clicked field, or "Direction" when only the direction flips.</summary>
    Public Class GridViewCollectionChangingEventArgs
        Inherits System.ComponentModel.CancelEventArgs

        Private ReadOnly _propertyName As String

        Public Sub New(propertyName As String)
            _propertyName = propertyName
        End Sub

        Public ReadOnly Property PropertyName As String
            Get
                Return _propertyName
            End Get
        End Property
    End Class

    Public Delegate Sub GridViewCollectionChangingEventHandler(sender As Object, e As GridViewCollectionChangingEventArgs)

    Public Class GridViewSummaryItem
        Public Property Name As String = String.Empty
        Public Property FormatString As String = "{0}"
        Public Property Aggregate As GridAggregateFunction = GridAggregateFunction.None

        Public Sub New()
        End Sub

        Public Sub New(name As String, formatString As String, aggregate As GridAggregateFunction)
            Me.Name = name
            Me.FormatString = formatString
            Me.Aggregate = aggregate
        End Sub
    End Class

    Public Class GridViewSummaryRowItem
        Inherits System.Collections.ObjectModel.Collection(Of GridViewSummaryItem)
    End Class

End Namespace
