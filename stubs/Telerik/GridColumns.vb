' Stand-in for Telerik grid columns (GridViewColumn and its data columns): each one drives a real DataGridView column.
Namespace Telerik.WinControls.UI

    Public MustInherit Class GridViewColumn
        ''' <summary>True while a width is set from code, so RadGridView reports only user resizing.</summary>
        Friend Shared SettingWidth As Boolean

        Friend ReadOnly GridColumn As DataGridViewColumn
        Private _fieldName As String = String.Empty
        Private _readOnly As Boolean

        Protected Sub New(column As DataGridViewColumn)
            GridColumn = column
            ' The DataGridView column points back to this object, for CellClick and sorting.
            column.Tag = Me
            column.SortMode = DataGridViewColumnSortMode.Programmatic
            TextAlignment = ContentAlignment.MiddleLeft
            HeaderTextAlignment = ContentAlignment.MiddleCenter
        End Sub

        Public Property Tag As Object

        Public Property HeaderText As String
            Get
                Return GridColumn.HeaderText
            End Get
            Set(value As String)
                GridColumn.HeaderText = value
            End Set
        End Property

        ''' <summary>The bound field: DataPropertyName of the DataGridView column.</summary>
        Public Property FieldName As String
            Get
                Return _fieldName
            End Get
            Set(value As String)
                _fieldName = If(value, String.Empty)
                GridColumn.DataPropertyName = _fieldName
            End Set
        End Property

        Public Property IsVisible As Boolean
            Get
                Return GridColumn.Visible
            End Get
            Set(value As Boolean)
                GridColumn.Visible = value
            End Set
        End Property

        Public Property Width As Integer
            Get
                Return GridColumn.Width
            End Get
            Set(value As Integer)
                SettingWidth = True
                Try
                    GridColumn.Width = Math.Min(65535, Math.Max(value, GridColumn.MinimumWidth))
                Finally
                    SettingWidth = False
                End Try
            End Set
        End Property

        Public Property MinWidth As Integer
            Get
                Return GridColumn.MinimumWidth
            End Get
            Set(value As Integer)
                SettingWidth = True
                Try
                    GridColumn.MinimumWidth = Math.Min(65535, Math.Max(2, value))
                Finally
                    SettingWidth = False
                End Try
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return _readOnly
            End Get
            Set(value As Boolean)
                _readOnly = value
                Try
                    GridColumn.ReadOnly = value
                Catch ex As InvalidOperationException
                End Try
            End Set
        End Property

        Public Property TextAlignment As ContentAlignment
            Get
                Return CType(GridColumn.DefaultCellStyle.Alignment, ContentAlignment)
            End Get
            Set(value As ContentAlignment)
                ' ContentAlignment and DataGridViewContentAlignment share their values.
                GridColumn.DefaultCellStyle.Alignment = CType(value, DataGridViewContentAlignment)
            End Set
        End Property

        Public Property HeaderTextAlignment As ContentAlignment
            Get
                Return CType(GridColumn.HeaderCell.Style.Alignment, ContentAlignment)
            End Get
            Set(value As ContentAlignment)
                GridColumn.HeaderCell.Style.Alignment = CType(value, DataGridViewContentAlignment)
            End Set
        End Property
    End Class

    Public MustInherit Class GridViewDataColumn
        Inherits GridViewColumn

        Private _formatString As String = String.Empty

        Protected Sub New(column As DataGridViewColumn)
            MyBase.New(column)
        End Sub

        ''' <summary>Composite format such as "{0:dd/MM/yy}"; the part after the colon becomes the cell format.</summary>
        Public Property FormatString As String
            Get
                Return _formatString
            End Get
            Set(value As String)
                _formatString = If(value, String.Empty)
                Dim format As String = _formatString
                ' Only the "{0:...}" and "{0}" shapes are unwrapped; any other text, such as
                ' "Total {0:N2}", goes to the cell style as a raw .NET format string, so
                ' surrounding text is not kept as it is in Telerik, where FormatString is applied
                ' with String.Format.
                If format.StartsWith("{0:") AndAlso format.EndsWith("}") Then
                    format = format.Substring(3, format.Length - 4)
                ElseIf format = "{0}" Then
                    format = String.Empty
                End If
                GridColumn.DefaultCellStyle.Format = format
            End Set
        End Property
    End Class

    Public Class GridViewTextBoxColumn
        Inherits GridViewDataColumn

        Public Sub New()
            MyBase.New(New DataGridViewTextBoxColumn())
        End Sub

        Public Sub New(fieldName As String)
            Me.New()
            Me.FieldName = fieldName
            HeaderText = fieldName
        End Sub

        Public Property WrapText As Boolean
            Get
                Return GridColumn.DefaultCellStyle.WrapMode = DataGridViewTriState.True
            End Get
            Set(value As Boolean)
                GridColumn.DefaultCellStyle.WrapMode = If(value, DataGridViewTriState.True, DataGridViewTriState.False)
            End Set
        End Property

        ''' <summary>
        ''' Multiline is only stored and changes neither display nor editing here, unlike Telerik,
        ''' where it gives the column a multi-line text editor.
        ''' </summary>
        Public Property Multiline As Boolean
    End Class

    Public Class GridViewDecimalColumn
        Inherits GridViewDataColumn

        Public Sub New()
            ' The cells are plain text boxes, so values are typed as text with no spin editor,
            ' unlike Telerik's decimal column.
            MyBase.New(New DataGridViewTextBoxColumn())
            TextAlignment = ContentAlignment.MiddleRight
        End Sub
    End Class

    Public Class GridViewDateTimeColumn
        Inherits GridViewDataColumn

        Public Sub New()
            ' The cells are plain text boxes with no date picker, unlike Telerik's date-time
            ' column, which edits through a calendar editor.
            MyBase.New(New DataGridViewTextBoxColumn())
        End Sub
    End Class

    Public Class GridViewCheckBoxColumn
        Inherits GridViewDataColumn

        Public Sub New()
            MyBase.New(New DataGridViewCheckBoxColumn())
            TextAlignment = ContentAlignment.MiddleCenter
        End Sub
    End Class

    Public Class GridViewImageColumn
        Inherits GridViewDataColumn

        Public Sub New()
            MyBase.New(New DataGridViewImageColumn With {.CellTemplate = New ImageCell()})
        End Sub

        Public Property ImageLayout As System.Windows.Forms.ImageLayout
            Get
                Select Case DirectCast(GridColumn, DataGridViewImageColumn).ImageLayout
                    Case DataGridViewImageCellLayout.Zoom
                        Return System.Windows.Forms.ImageLayout.Zoom
                    Case DataGridViewImageCellLayout.Stretch
                        Return System.Windows.Forms.ImageLayout.Stretch
                    Case Else
                        Return System.Windows.Forms.ImageLayout.None
                End Select
            End Get
            Set(value As System.Windows.Forms.ImageLayout)
                Dim layout As DataGridViewImageCellLayout = DataGridViewImageCellLayout.Normal
                If value = System.Windows.Forms.ImageLayout.Zoom Then layout = DataGridViewImageCellLayout.Zoom
                If value = System.Windows.Forms.ImageLayout.Stretch Then layout = DataGridViewImageCellLayout.Stretch
                DirectCast(GridColumn, DataGridViewImageColumn).ImageLayout = layout
            End Set
        End Property
    End Class

    ''' <summary>Image cell that paints empty values blank and accepts image bytes (Mono converts neither DBNull nor bytes itself).</summary>
    Friend Class ImageCell
        Inherits DataGridViewImageCell

        Private Shared ReadOnly BlankImage As New Bitmap(1, 1)

        Protected Overrides Function GetFormattedValue(value As Object, rowIndex As Integer, ByRef cellStyle As DataGridViewCellStyle, valueTypeConverter As System.ComponentModel.TypeConverter, formattedValueTypeConverter As System.ComponentModel.TypeConverter, context As DataGridViewDataErrorContexts) As Object
            If value Is Nothing OrElse value Is DBNull.Value Then Return BlankImage
            If TypeOf value Is Byte() Then
                Try
                    Return Image.FromStream(New IO.MemoryStream(DirectCast(value, Byte())))
                Catch ex As ArgumentException
                    Return BlankImage
                End Try
            End If
            Return MyBase.GetFormattedValue(value, rowIndex, cellStyle, valueTypeConverter, formattedValueTypeConverter, context)
        End Function
    End Class

    ''' <summary>The grid's columns; adding or removing one adds or removes its DataGridView column.</summary>
    Public Class GridViewColumnCollection
        Inherits System.Collections.ObjectModel.Collection(Of GridViewDataColumn)

        Private ReadOnly _grid As DataGridView

        Friend Sub New(grid As DataGridView)
            _grid = grid
        End Sub

        Protected Overrides Sub InsertItem(index As Integer, item As GridViewDataColumn)
            MyBase.InsertItem(index, item)
            _grid.Columns.Insert(Math.Min(index, _grid.Columns.Count), item.GridColumn)
        End Sub

        Protected Overrides Sub RemoveItem(index As Integer)
            _grid.Columns.Remove(Me(index).GridColumn)
            MyBase.RemoveItem(index)
        End Sub

        Protected Overrides Sub SetItem(index As Integer, item As GridViewDataColumn)
            RemoveItem(index)
            InsertItem(index, item)
        End Sub

        Protected Overrides Sub ClearItems()
            For Each col As GridViewDataColumn In Me
                _grid.Columns.Remove(col.GridColumn)
            Next
            MyBase.ClearItems()
        End Sub
    End Class

End Namespace
