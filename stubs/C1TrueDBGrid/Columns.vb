' Stand-in for the ComponentOne C1TrueDBGrid column, split, style and value-item types, kept as settings that
' the grid applies to its DataGridView columns.
Namespace C1.Win.C1TrueDBGrid

    ''' <summary>A data column of the grid: bound field, caption, value items and the current row's value.</summary>
    Public Class C1DataColumn
        Private _dataField As String = String.Empty
        Private _caption As String = String.Empty
        Friend Owner As C1TrueDBGrid
        Friend GridColumn As DataGridViewColumn
        Friend ReadOnly Display As C1DisplayColumn

        Public Sub New()
            Display = New C1DisplayColumn(Me)
            ValueItems = New ValueItemSet(Me)
        End Sub

        Public Property Tag As Object
        Public ReadOnly Property ValueItems As ValueItemSet

        Public Property DataField As String
            Get
                Return _dataField
            End Get
            Set(value As String)
                _dataField = If(value, String.Empty)
                Changed()
            End Set
        End Property

        Public Property Caption As String
            Get
                Return _caption
            End Get
            Set(value As String)
                _caption = If(value, String.Empty)
                If GridColumn IsNot Nothing Then GridColumn.HeaderText = _caption
            End Set
        End Property

        ''' <summary>The current row's value (the text being typed while the cell is edited); DBNull without a row.</summary>
        Public Property Value As Object
            Get
                If Owner Is Nothing Then Return DBNull.Value
                Return Owner.GetCellValue(Me)
            End Get
            Set(value As Object)
                If Owner IsNot Nothing Then Owner.SetCellValue(Me, value)
            End Set
        End Property

        ''' <summary>The current row's value as shown, translated through the value items.</summary>
        Public Property Text As String
            Get
                Dim v As Object = Value
                Dim shown As String = TryCast(ValueItems.Translated(v), String)
                Return If(shown, Convert.ToString(v))
            End Get
            Set(value As String)
                Me.Value = value
            End Set
        End Property

        Friend Sub Changed()
            If Owner IsNot Nothing Then Owner.RebuildColumns()
        End Sub
    End Class

    Public Class C1DataColumnCollection
        Inherits ObjectModel.Collection(Of C1DataColumn)
        Private ReadOnly _grid As C1TrueDBGrid

        Friend Sub New(grid As C1TrueDBGrid)
            _grid = grid
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As C1DataColumn)
            MyBase.InsertItem(index, item)
            item.Owner = _grid
            _grid.RebuildColumns()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            Items(index).Owner = Nothing
            Items(index).GridColumn = Nothing
            MyBase.RemoveItem(index)
            _grid.RebuildColumns()
        End Sub

        Protected Overrides Sub ClearItems()
            For Each c As C1DataColumn In Items
                c.Owner = Nothing
                c.GridColumn = Nothing
            Next
            MyBase.ClearItems()
            _grid.RebuildColumns()
        End Sub
    End Class

    ''' <summary>How a column shows in the split: width, visibility, locking, button and styles.</summary>
    Public Class C1DisplayColumn
        Private ReadOnly _column As C1DataColumn
        Private _width As Integer = 100
        Private _visible As Boolean = True
        Private _locked As Boolean
        Private _allowSizing As Boolean = True
        Private _buttonText As Boolean

        Friend Sub New(column As C1DataColumn)
            _column = column
            Style = New GridStyle(AddressOf Apply)
            HeadingStyle = New GridStyle(AddressOf Apply)
        End Sub

        Public ReadOnly Property Style As GridStyle
        Public ReadOnly Property HeadingStyle As GridStyle

        ''' <summary>A width of 0 hides the column.</summary>
        Public Property Width As Integer
            Get
                Return _width
            End Get
            Set(value As Integer)
                _width = value
                Apply()
            End Set
        End Property

        Public Property Visible As Boolean
            Get
                Return _visible
            End Get
            Set(value As Boolean)
                _visible = value
                Apply()
            End Set
        End Property

        Public Property Locked As Boolean
            Get
                Return _locked
            End Get
            Set(value As Boolean)
                _locked = value
                Apply()
            End Set
        End Property

        Public Property AllowSizing As Boolean
            Get
                Return _allowSizing
            End Get
            Set(value As Boolean)
                _allowSizing = value
                Apply()
            End Set
        End Property

        ''' <summary>Cells act as buttons: a click raises the grid's ButtonClick.</summary>
        Public Property ButtonText As Boolean
            Get
                Return _buttonText
            End Get
            Set(value As Boolean)
                If value = _buttonText Then Return
                _buttonText = value
                _column.Changed()
            End Set
        End Property

        Friend Sub Apply()
            Dim gc As DataGridViewColumn = _column.GridColumn
            If gc Is Nothing Then Return
            gc.Width = Math.Max(_width, gc.MinimumWidth)
            gc.Visible = _visible AndAlso _width > 0
            Try
                ' A check box toggled by ButtonClick must not also toggle by itself.
                gc.ReadOnly = _locked OrElse (_buttonText AndAlso TypeOf gc Is DataGridViewCheckBoxColumn)
            Catch ex As InvalidOperationException
                ' Bound to a read-only field: it stays read-only.
            End Try
            gc.Resizable = If(_allowSizing, DataGridViewTriState.True, DataGridViewTriState.False)
            gc.DefaultCellStyle.Alignment = Style.Alignment
            gc.DefaultCellStyle.ForeColor = Style.ForeColor
            ' Only the heading's alignment reaches the header cell; HeadingStyle colours are
            ' dropped, unlike C1TrueDBGrid, where they colour the column heading.
            gc.HeaderCell.Style.Alignment = HeadingStyle.Alignment
        End Sub
    End Class

    Public Class C1DisplayColumnCollection
        Implements IEnumerable(Of C1DisplayColumn)
        Private ReadOnly _grid As C1TrueDBGrid

        Friend Sub New(grid As C1TrueDBGrid)
            _grid = grid
        End Sub

        Default Public ReadOnly Property Item(column As C1DataColumn) As C1DisplayColumn
            Get
                Return column.Display
            End Get
        End Property

        Default Public ReadOnly Property Item(index As Integer) As C1DisplayColumn
            Get
                Return _grid.Columns(index).Display
            End Get
        End Property

        Public ReadOnly Property Count As Integer
            Get
                Return _grid.Columns.Count
            End Get
        End Property

        Public Function GetEnumerator() As IEnumerator(Of C1DisplayColumn) Implements IEnumerable(Of C1DisplayColumn).GetEnumerator
            Return _grid.Columns.Select(Function(c) c.Display).GetEnumerator()
        End Function

        Private Function GetEnumerator1() As IEnumerator Implements IEnumerable.GetEnumerator
            Return GetEnumerator()
        End Function
    End Class

    ''' <summary>The grid's only split: all columns, in order.</summary>
    Public Class Split
        Private ReadOnly _grid As C1TrueDBGrid

        Friend Sub New(grid As C1TrueDBGrid)
            _grid = grid
            DisplayColumns = New C1DisplayColumnCollection(grid)
        End Sub

        Public ReadOnly Property DisplayColumns As C1DisplayColumnCollection
        ''' <summary>
        ''' SplitSize and CaptionHeight are only stored and change nothing on screen in this stub,
        ''' unlike C1TrueDBGrid, where they size the split and its caption bar.
        ''' </summary>
        Public Property SplitSize As Integer
        Public Property CaptionHeight As Integer

        Public Property ColumnCaptionHeight As Integer
            Get
                Return _grid.ColumnHeadersHeight
            End Get
            Set(value As Integer)
                _grid.ColumnHeadersHeight = Math.Max(4, value)
            End Set
        End Property
    End Class

    ''' <summary>Alignment and colours of cells, headings or rows; changes are handed to the owner.</summary>
    Public Class GridStyle
        Private ReadOnly _changed As Action
        Private _horizontal As AlignHorzEnum = AlignHorzEnum.General
        Private _vertical As AlignVertEnum = AlignVertEnum.Center
        Private _foreColor As Color = Color.Empty
        Private _backColor As Color = Color.Empty

        Friend Sub New(changed As Action)
            _changed = changed
        End Sub

        Public Property HorizontalAlignment As AlignHorzEnum
            Get
                Return _horizontal
            End Get
            Set(value As AlignHorzEnum)
                _horizontal = value
                _changed()
            End Set
        End Property

        Public Property VerticalAlignment As AlignVertEnum
            Get
                Return _vertical
            End Get
            Set(value As AlignVertEnum)
                _vertical = value
                _changed()
            End Set
        End Property

        Public Property ForeColor As Color
            Get
                Return _foreColor
            End Get
            Set(value As Color)
                _foreColor = value
                _changed()
            End Set
        End Property

        ''' <summary>
        ''' BackColor is kept, but C1DisplayColumn.Apply never copies it to the DataGridView column,
        ''' so it has no visible effect here, unlike C1TrueDBGrid, where a style's BackColor paints
        ''' the cells.
        ''' </summary>
        Public Property BackColor As Color
            Get
                Return _backColor
            End Get
            Set(value As Color)
                _backColor = value
                _changed()
            End Set
        End Property

        Friend ReadOnly Property Alignment As DataGridViewContentAlignment
            Get
                Dim h As Integer = If(_horizontal = AlignHorzEnum.Center, 1, If(_horizontal = AlignHorzEnum.Far, 2, 0))
                ' TopLeft = 1, TopCenter = 2, TopRight = 4, MiddleLeft = 16 ... BottomRight = 1024.
                Return CType(1 << (CInt(_vertical) * 4 + h), DataGridViewContentAlignment)
            End Get
        End Property
    End Class

    Public Class GridScrollBar
        Private ReadOnly _changed As Action
        Private _style As ScrollBarStyleEnum = ScrollBarStyleEnum.Automatic

        Friend Sub New(changed As Action)
            _changed = changed
        End Sub

        Public Property Style As ScrollBarStyleEnum
            Get
                Return _style
            End Get
            Set(value As ScrollBarStyleEnum)
                _style = value
                _changed()
            End Set
        End Property
    End Class

    ''' <summary>A stored value and what is shown for it (text or image).</summary>
    Public Class ValueItem
        Public Sub New()
        End Sub

        Public Sub New(value As Object, displayValue As Object)
            Me.Value = value
            Me.DisplayValue = displayValue
        End Sub

        Public Property Value As Object
        Public Property DisplayValue As Object
    End Class

    Public Class ValueItemCollection
        Inherits ObjectModel.Collection(Of ValueItem)
        Private ReadOnly _column As C1DataColumn

        Friend Sub New(column As C1DataColumn)
            _column = column
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As ValueItem)
            MyBase.InsertItem(index, item)
            _column.Changed()
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            MyBase.RemoveItem(index)
            _column.Changed()
        End Sub
    End Class

    ''' <summary>The column's value items: Translate shows DisplayValue for Value, ComboBox edits through a list.</summary>
    Public Class ValueItemSet
        Private ReadOnly _column As C1DataColumn
        Private _translate As Boolean
        Private _presentation As PresentationEnum = PresentationEnum.Normal

        Friend Sub New(column As C1DataColumn)
            _column = column
            Values = New ValueItemCollection(column)
        End Sub

        Public ReadOnly Property Values As ValueItemCollection

        Public Property Translate As Boolean
            Get
                Return _translate
            End Get
            Set(value As Boolean)
                _translate = value
                _column.Changed()
            End Set
        End Property

        Public Property Presentation As PresentationEnum
            Get
                Return _presentation
            End Get
            Set(value As PresentationEnum)
                _presentation = value
                _column.Changed()
            End Set
        End Property

        ''' <summary>The DisplayValue whose Value has the same text as v, when Translate is on; else Nothing.</summary>
        Friend Function Translated(v As Object) As Object
            If Not _translate Then Return Nothing
            Dim key As String = Convert.ToString(v)
            For Each item As ValueItem In Values
                If Convert.ToString(item.Value) = key Then Return item.DisplayValue
            Next
            Return Nothing
        End Function
    End Class

End Namespace
