' Stand-in for Telerik RadGridView: a control hosting a DataGridView bound to the same data, with the Telerik-style members the project uses.
Namespace Telerik.WinControls.UI

    Public Class RadGridView
        Inherits Control

        Private WithEvents Grid As New DataGridView
        Private ReadOnly _footer As New System.Windows.Forms.Label
        Private ReadOnly _columns As GridViewColumnCollection
        Private ReadOnly _template As GridViewTemplate
        Private ReadOnly _tableElement As GridTableElement
        Private ReadOnly _summaryRowsBottom As New List(Of GridViewSummaryRowItem)
        Private _enableAlternatingRowColor As Boolean
        Private _boundList As System.ComponentModel.IBindingList

        Public Event CellClick As GridViewCellEventHandler
        Public Event SortChanging As GridViewCollectionChangingEventHandler
        ''' <summary>Raised when the user resizes a column (not for widths set from code).</summary>
        Public Event ColumnWidthChanged As ColumnWidthChangedEventHandler

        Public Sub New()
            _columns = New GridViewColumnCollection(Grid)
            _template = New GridViewTemplate(Me)
            _tableElement = New GridTableElement(Me)
            With Grid
                .Dock = DockStyle.Fill
                .BackgroundColor = SystemColors.Window
                .SelectionMode = DataGridViewSelectionMode.FullRowSelect
                .MultiSelect = False
                .AllowUserToResizeRows = False
                .ColumnHeadersHeightSizeMode = DataGridViewColumnHeadersHeightSizeMode.DisableResizing
                .RowTemplate.Height = 24
            End With
            With _footer
                .Dock = DockStyle.Bottom
                .AutoSize = False
                .TextAlign = ContentAlignment.MiddleRight
                .Visible = False
            End With
            Controls.Add(Grid)
            Controls.Add(_footer)
            Size = New Size(240, 150)
        End Sub

        Friend ReadOnly Property InnerGrid As DataGridView
            Get
                Return Grid
            End Get
        End Property

        Public Property AutoGenerateColumns As Boolean
            Get
                Return Grid.AutoGenerateColumns
            End Get
            Set(value As Boolean)
                Grid.AutoGenerateColumns = value
            End Set
        End Property

        Public Property DataSource As Object
            Get
                Return Grid.DataSource
            End Get
            Set(value As Object)
                If _boundList IsNot Nothing Then RemoveHandler _boundList.ListChanged, AddressOf BoundList_ListChanged
                Grid.DataSource = value
                _boundList = TryCast(BoundList(), System.ComponentModel.IBindingList)
                If _boundList IsNot Nothing Then AddHandler _boundList.ListChanged, AddressOf BoundList_ListChanged
                UpdateSortGlyphs()
                UpdateFooter()
            End Set
        End Property

        Public ReadOnly Property Columns As GridViewColumnCollection
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Rows As GridViewRowCollection
            Get
                Return New GridViewRowCollection(Me)
            End Get
        End Property

        Public ReadOnly Property CurrentRow As GridViewRowInfo
            Get
                Dim index As Integer = CurrentRowIndex
                Return If(index < 0, Nothing, New GridViewRowInfo(Me, index))
            End Get
        End Property

        Public ReadOnly Property MasterTemplate As GridViewTemplate
            Get
                Return _template
            End Get
        End Property

        Public ReadOnly Property TableElement As GridTableElement
            Get
                Return _tableElement
            End Get
        End Property

        Public ReadOnly Property SortDescriptors As Telerik.WinControls.Data.SortDescriptorCollection
            Get
                Return _template.SortDescriptors
            End Get
        End Property

        Public ReadOnly Property FilterDescriptors As Telerik.WinControls.Data.FilterDescriptorCollection
            Get
                Return _template.FilterDescriptors
            End Get
        End Property

        ''' <summary>Summary rows shown as one footer line under the grid.</summary>
        Public ReadOnly Property SummaryRowsBottom As List(Of GridViewSummaryRowItem)
            Get
                ' Telerik draws each summary item in a summary row under its own column; here the
                ' items of every summary row are joined into one right-aligned label, and the
                ' column header is put before a total only when there are two or more items.
                Return _summaryRowsBottom
            End Get
        End Property

        Public Property EnableSorting As Boolean
            Get
                Return _template.EnableSorting
            End Get
            Set(value As Boolean)
                _template.EnableSorting = value
            End Set
        End Property

        Public Property EnableGrouping As Boolean

        Public Property EnableAlternatingRowColor As Boolean
            Get
                Return _enableAlternatingRowColor
            End Get
            Set(value As Boolean)
                _enableAlternatingRowColor = value
                ApplyAlternatingColor()
            End Set
        End Property

        Public Property [ReadOnly] As Boolean
            Get
                Return Grid.ReadOnly
            End Get
            Set(value As Boolean)
                Grid.ReadOnly = value
                Grid.AllowUserToDeleteRows = Not value
            End Set
        End Property

        Public Property SelectionMode As GridViewSelectionMode
            Get
                Return If(Grid.SelectionMode = DataGridViewSelectionMode.FullRowSelect, GridViewSelectionMode.FullRowSelect, GridViewSelectionMode.CellSelect)
            End Get
            Set(value As GridViewSelectionMode)
                Grid.SelectionMode = If(value = GridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            End Set
        End Property

        Public Sub BeginUpdate()
            Grid.SuspendLayout()
        End Sub

        Public Sub EndUpdate()
            Grid.ResumeLayout()
            UpdateFooter()
        End Sub

#Region "Rows and cells"

        Friend Sub ApplyAlternatingColor()
            Grid.AlternatingRowsDefaultCellStyle.BackColor = If(_enableAlternatingRowColor, _tableElement.AlternatingRowColor, Color.Empty)
        End Sub

        ''' <summary>The list the grid shows (a DataView for a DataTable source), or Nothing.</summary>
        Private Function BoundList() As IList
            If Grid.DataSource Is Nothing Then Return Nothing
            Return TryCast(ListBindingHelper.GetList(Grid.DataSource, Grid.DataMember), IList)
        End Function

        Friend ReadOnly Property DataRowCount As Integer
            Get
                Return Grid.Rows.Count - If(Grid.NewRowIndex >= 0, 1, 0)
            End Get
        End Property

        Friend ReadOnly Property CurrentRowIndex As Integer
            Get
                Return If(Grid.CurrentCell Is Nothing, -1, Grid.CurrentCell.RowIndex)
            End Get
        End Property

        Friend Sub MakeCurrent(index As Integer)
            Dim col As DataGridViewColumn = Grid.Columns.Cast(Of DataGridViewColumn)().Where(Function(c) c.Visible).OrderBy(Function(c) c.DisplayIndex).FirstOrDefault()
            If col Is Nothing OrElse index < 0 OrElse index >= Grid.Rows.Count Then Return
            Grid.CurrentCell = Grid.Rows(index).Cells(col.Index)
        End Sub

        Private Function FindColumn(fieldName As String) As DataGridViewColumn
            For Each col As DataGridViewColumn In Grid.Columns
                If String.Equals(col.DataPropertyName, fieldName, StringComparison.OrdinalIgnoreCase) Then Return col
            Next
            Return Nothing
        End Function

        Friend Function GetCellValue(index As Integer, fieldName As String) As Object
            Dim list As IList = BoundList()
            If list IsNot Nothing AndAlso index >= 0 AndAlso index < list.Count Then
                Dim item As Object = list(index)
                Dim drv As DataRowView = TryCast(item, DataRowView)
                If drv IsNot Nothing Then
                    If drv.Row.Table.Columns.Contains(fieldName) Then Return drv(fieldName)
                Else
                    Dim prop As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(item).Find(fieldName, True)
                    If prop IsNot Nothing Then Return prop.GetValue(item)
                End If
            End If
            Dim col As DataGridViewColumn = FindColumn(fieldName)
            If col Is Nothing OrElse index < 0 OrElse index >= Grid.Rows.Count Then Return Nothing
            Return Grid.Rows(index).Cells(col.Index).Value
        End Function

        Friend Sub SetCellValue(index As Integer, fieldName As String, value As Object)
            Dim list As IList = BoundList()
            If list IsNot Nothing AndAlso index >= 0 AndAlso index < list.Count Then
                Dim item As Object = list(index)
                Dim drv As DataRowView = TryCast(item, DataRowView)
                If drv IsNot Nothing Then
                    If drv.Row.Table.Columns.Contains(fieldName) Then
                        drv.Row(fieldName) = If(value, DBNull.Value)
                        Return
                    End If
                Else
                    Dim prop As System.ComponentModel.PropertyDescriptor = System.ComponentModel.TypeDescriptor.GetProperties(item).Find(fieldName, True)
                    If prop IsNot Nothing AndAlso Not prop.IsReadOnly Then
                        prop.SetValue(item, value)
                        Grid.InvalidateRow(index)
                        Return
                    End If
                End If
            End If
            Dim col As DataGridViewColumn = FindColumn(fieldName)
            If col Is Nothing OrElse index < 0 OrElse index >= Grid.Rows.Count Then Return
            Grid.Rows(index).Cells(col.Index).Value = value
        End Sub

#End Region

#Region "Sorting and summaries"

        ''' <summary>First field of a DataView sort text, e.g. "[C5] DESC, C6" gives C5 and descending.</summary>
        Private Shared Function ParseSort(sort As String, ByRef descending As Boolean) As String
            descending = False
            If String.IsNullOrEmpty(sort) Then Return String.Empty
            Dim first As String = sort.Split(","c)(0).Trim()
            If first.ToUpperInvariant().EndsWith(" DESC") Then
                descending = True
                first = first.Substring(0, first.Length - 5).TrimEnd()
            ElseIf first.ToUpperInvariant().EndsWith(" ASC") Then
                first = first.Substring(0, first.Length - 4).TrimEnd()
            End If
            If first.StartsWith("[") AndAlso first.EndsWith("]") Then first = first.Substring(1, first.Length - 2)
            Return first
        End Function

        ''' <summary>
        ''' A header click sorts only a DataView (a DataTable source) and only by a column whose
        ''' type is IComparable, and it writes the sort straight into DataView.Sort without touching
        ''' SortDescriptors; Telerik sorts any bound source through its own data layer and records
        ''' the sort as a SortDescriptor.
        ''' </summary>
        Private Sub Grid_ColumnHeaderMouseClick(sender As Object, e As DataGridViewCellMouseEventArgs) Handles Grid.ColumnHeaderMouseClick
            If Not EnableSorting OrElse e.Button <> MouseButtons.Left OrElse e.ColumnIndex < 0 Then Return
            Dim col As GridViewColumn = TryCast(Grid.Columns(e.ColumnIndex).Tag, GridViewColumn)
            Dim view As DataView = TryCast(BoundList(), DataView)
            If col Is Nothing OrElse view Is Nothing OrElse Not view.Table.Columns.Contains(col.FieldName) Then Return
            If Not GetType(IComparable).IsAssignableFrom(view.Table.Columns(col.FieldName).DataType) Then Return

            Dim descending As Boolean
            Dim sameField As Boolean = String.Equals(ParseSort(view.Sort, descending), col.FieldName, StringComparison.OrdinalIgnoreCase)
            ' The same column again flips the direction; another column starts ascending.
            descending = sameField AndAlso Not descending
            Dim args As New GridViewCollectionChangingEventArgs(If(sameField, "Direction", col.FieldName))
            RaiseEvent SortChanging(Me, args)
            If args.Cancel Then Return
            ' The handler may have changed or replaced the view.
            view = TryCast(BoundList(), DataView)
            If view Is Nothing OrElse Not view.Table.Columns.Contains(col.FieldName) Then Return
            view.Sort = "[" & col.FieldName & "]" & If(descending, " DESC", "")
            UpdateSortGlyphs()
        End Sub

        Private Sub UpdateSortGlyphs()
            Dim view As DataView = TryCast(BoundList(), DataView)
            Dim descending As Boolean
            Dim field As String = If(view Is Nothing, String.Empty, ParseSort(view.Sort, descending))
            For Each col As DataGridViewColumn In Grid.Columns
                If col.SortMode = DataGridViewColumnSortMode.NotSortable Then Continue For
                If field.Length > 0 AndAlso String.Equals(col.DataPropertyName, field, StringComparison.OrdinalIgnoreCase) Then
                    col.HeaderCell.SortGlyphDirection = If(descending, SortOrder.Descending, SortOrder.Ascending)
                Else
                    col.HeaderCell.SortGlyphDirection = SortOrder.None
                End If
            Next
        End Sub

        ''' <summary>Shows the summary items as one line under the grid, e.g. "Totale: 1250".</summary>
        Private Sub UpdateFooter()
            Dim items As List(Of GridViewSummaryItem) = _summaryRowsBottom.SelectMany(Function(r) r).ToList()
            Dim list As IList = BoundList()
            If items.Count = 0 OrElse list Is Nothing Then
                _footer.Visible = False
                Return
            End If
            Dim parts As New List(Of String)
            For Each item As GridViewSummaryItem In items
                Dim total As Double = 0
                For i As Integer = 0 To list.Count - 1
                    If item.Aggregate = GridAggregateFunction.Count Then
                        total += 1
                    ElseIf item.Aggregate = GridAggregateFunction.Sum Then
                        Dim value As Object = GetCellValue(i, item.Name)
                        If value IsNot Nothing AndAlso value IsNot DBNull.Value AndAlso IsNumeric(value) Then total += Convert.ToDouble(value)
                    End If
                Next
                Dim text As String = String.Format(item.FormatString, total)
                If items.Count > 1 Then
                    Dim col As DataGridViewColumn = FindColumn(item.Name)
                    If col IsNot Nothing AndAlso col.HeaderText.Length > 0 Then text = col.HeaderText & " - " & text
                End If
                parts.Add(text)
            Next
            _footer.Text = String.Join("     ", parts)
            _footer.Height = Font.Height + 6
            _footer.Visible = True
        End Sub

        ''' <summary>Keeps glyphs and totals in step with sorts, filters and edits of the bound list.</summary>
        Private Sub BoundList_ListChanged(sender As Object, e As System.ComponentModel.ListChangedEventArgs)
            Select Case e.ListChangedType
                Case System.ComponentModel.ListChangedType.Reset
                    UpdateSortGlyphs()
                    UpdateFooter()
                Case System.ComponentModel.ListChangedType.ItemAdded, System.ComponentModel.ListChangedType.ItemDeleted
                    UpdateFooter()
                Case System.ComponentModel.ListChangedType.ItemChanged
                    ' Only a change to a summed field (or an unknown one) needs new totals.
                    If e.PropertyDescriptor Is Nothing OrElse _summaryRowsBottom.SelectMany(Function(r) r).Any(Function(i) String.Equals(i.Name, e.PropertyDescriptor.Name, StringComparison.OrdinalIgnoreCase)) Then UpdateFooter()
            End Select
        End Sub

        Private Sub Grid_DataBindingComplete(sender As Object, e As DataGridViewBindingCompleteEventArgs) Handles Grid.DataBindingComplete
            UpdateSortGlyphs()
            UpdateFooter()
        End Sub

#End Region

#Region "Events passed on from the DataGridView"

        ''' <summary>
        ''' Clicks on column headers or row headers raise no CellClick here, while Telerik also
        ''' raises CellClick for header cells, with a row index of -1.
        ''' </summary>
        Private Sub Grid_CellClick(sender As Object, e As DataGridViewCellEventArgs) Handles Grid.CellClick
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 Then Return
            RaiseEvent CellClick(Me, New GridViewCellEventArgs(New GridViewRowInfo(Me, e.RowIndex), TryCast(Grid.Columns(e.ColumnIndex).Tag, GridViewColumn)))
        End Sub

        Private Sub Grid_ColumnWidthChanged(sender As Object, e As DataGridViewColumnEventArgs) Handles Grid.ColumnWidthChanged
            If GridViewColumn.SettingWidth Then Return
            RaiseEvent ColumnWidthChanged(Me, New ColumnWidthChangedEventArgs(e.Column.Index))
        End Sub

        Private Sub Grid_DataError(sender As Object, e As DataGridViewDataErrorEventArgs) Handles Grid.DataError
            ' A value the cell cannot show (e.g. text in an image column) is left blank instead of a message box.
            e.ThrowException = False
        End Sub

        Private Sub Grid_Click(sender As Object, e As EventArgs) Handles Grid.Click
            OnClick(e)
        End Sub

        Private Sub Grid_DoubleClick(sender As Object, e As EventArgs) Handles Grid.DoubleClick
            OnDoubleClick(e)
        End Sub

        Private Sub Grid_KeyDown(sender As Object, e As KeyEventArgs) Handles Grid.KeyDown
            OnKeyDown(e)
        End Sub

        Private Sub Grid_KeyUp(sender As Object, e As KeyEventArgs) Handles Grid.KeyUp
            OnKeyUp(e)
        End Sub

        Private Sub Grid_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Grid.KeyPress
            OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnGotFocus(e As EventArgs)
            MyBase.OnGotFocus(e)
            Grid.Focus()
        End Sub

#End Region

    End Class

End Namespace
