' Stand-in for the ComponentOne C1TrueDBGrid control, drawn by a WinForms DataGridView: one split, the columns the
' caller adds (bound by DataField), value items, button cells and the grid options the parts set.
Namespace C1.Win.C1TrueDBGrid

    Public Class C1TrueDBGrid
        Inherits DataGridView

        Private ReadOnly _columns As C1DataColumnCollection
        Private ReadOnly _styles As New Dictionary(Of String, GridStyle)(StringComparer.OrdinalIgnoreCase)
        Private _allowSort As Boolean = True
        Private _alternatingRows As Boolean
        Private _marqueeStyle As MarqueeEnum = MarqueeEnum.FloatingEditor
        Private _tabAction As TabActionEnum = TabActionEnum.ControlNavigation
        Private _rebuilding As Boolean
        Private _updating As Boolean
        Private _updateValue As Tuple(Of Object)

        ''' <summary>Also raised for keys typed into the cell editor, whose KeyChar changes reach the editor.</summary>
        Public Shadows Event KeyDown As KeyEventHandler
        Public Shadows Event KeyPress As KeyPressEventHandler
        ''' <summary>Raised when an edited cell is about to be written; setting the column's Value changes what is written.</summary>
        Public Event BeforeColUpdate As EventHandler(Of BeforeColUpdateEventArgs)
        ''' <summary>Raised by a click on a cell of a column whose display column has ButtonText.</summary>
        Public Event ButtonClick As EventHandler(Of ColEventArgs)

        Public Sub New()
            _columns = New C1DataColumnCollection(Me)
            ' Always exactly one split, held in a read-only collection. C1TrueDBGrid, by contrast,
            ' can be divided into several splits.
            Splits = New ObjectModel.ReadOnlyCollection(Of Split)({New Split(Me)})
            VScrollBar = New GridScrollBar(AddressOf ApplyScrollBars)
            HScrollBar = New GridScrollBar(AddressOf ApplyScrollBars)
            AutoGenerateColumns = False
            AllowUserToAddRows = False
            AllowUserToDeleteRows = False
            RowHeadersWidth = 20
            StandardTab = True
        End Sub

        Public Shadows ReadOnly Property Columns As C1DataColumnCollection
            Get
                Return _columns
            End Get
        End Property

        Public ReadOnly Property Splits As ObjectModel.ReadOnlyCollection(Of Split)
        Public ReadOnly Property VScrollBar As GridScrollBar
        Public ReadOnly Property HScrollBar As GridScrollBar
        ''' <summary>
        ''' Caption draws no caption bar in this stub, unlike C1TrueDBGrid, which shows it above the
        ''' grid; here it only titles the error box from OnDataError. DataView, FlatStyle and
        ''' AllowColSelect are only stored and change nothing here. In C1TrueDBGrid they set the
        ''' display mode, the drawing style and whether columns can be selected from their headers.
        ''' </summary>
        Public Property Caption As String = String.Empty
        Public Property DataView As DataViewEnum = DataViewEnum.Normal
        Public Property FlatStyle As FlatModeEnum = FlatModeEnum.Standard
        Public Property AllowColSelect As Boolean = True

        ''' <summary>Named styles; "EvenRow" and "OddRow" colour the rows.</summary>
        Public ReadOnly Property Styles(name As String) As GridStyle
            Get
                Dim s As GridStyle = Nothing
                If Not _styles.TryGetValue(name, s) Then
                    s = New GridStyle(AddressOf ApplyRowStyles)
                    _styles(name) = s
                End If
                Return s
            End Get
        End Property

        Public Property AllowAddNew As Boolean
            Get
                Return AllowUserToAddRows
            End Get
            Set(value As Boolean)
                AllowUserToAddRows = value
            End Set
        End Property

        Public Property AllowDelete As Boolean
            Get
                Return AllowUserToDeleteRows
            End Get
            Set(value As Boolean)
                AllowUserToDeleteRows = value
            End Set
        End Property

        Public Property RecordSelectors As Boolean
            Get
                Return RowHeadersVisible
            End Get
            Set(value As Boolean)
                RowHeadersVisible = value
            End Set
        End Property

        Public Property AllowSort As Boolean
            Get
                Return _allowSort
            End Get
            Set(value As Boolean)
                _allowSort = value
                For Each gc As DataGridViewColumn In MyBase.Columns
                    gc.SortMode = SortMode()
                Next
            End Set
        End Property

        Public Property AlternatingRows As Boolean
            Get
                Return _alternatingRows
            End Get
            Set(value As Boolean)
                _alternatingRows = value
                ApplyRowStyles()
            End Set
        End Property

        Public Property RowHeight As Integer
            Get
                Return RowTemplate.Height
            End Get
            Set(value As Integer)
                RowTemplate.Height = value
                For Each r As DataGridViewRow In Rows
                    r.Height = value
                Next
            End Set
        End Property

        Public Property TabAction As TabActionEnum
            Get
                Return _tabAction
            End Get
            Set(value As TabActionEnum)
                _tabAction = value
                StandardTab = (value = TabActionEnum.ControlNavigation)
            End Set
        End Property

        ''' <summary>HighlightRow selects whole rows.</summary>
        Public Property MarqueeStyle As MarqueeEnum
            Get
                Return _marqueeStyle
            End Get
            Set(value As MarqueeEnum)
                _marqueeStyle = value
                SelectionMode = If(value = MarqueeEnum.HighlightRow, DataGridViewSelectionMode.FullRowSelect, DataGridViewSelectionMode.CellSelect)
            End Set
        End Property

        Public ReadOnly Property AddNewMode As AddNewModeEnum
            Get
                If CurrentCellAddress.Y >= 0 AndAlso CurrentCellAddress.Y = NewRowIndex Then Return AddNewModeEnum.AddNewCurrent
                Return AddNewModeEnum.NoAddNew
            End Get
        End Property

        Public Property EditActive As Boolean
            Get
                Return IsCurrentCellInEditMode
            End Get
            Set(value As Boolean)
                If value Then
                    BeginEdit(True)
                ElseIf IsCurrentCellInEditMode Then
                    EndEdit()
                End If
            End Set
        End Property

        ''' <summary>How many characters of the cell being edited are selected (0 when no cell is edited).</summary>
        Public ReadOnly Property SelectionLength As Integer
            Get
                Dim box As TextBox = TryCast(EditingControl, TextBox)
                Return If(box Is Nothing, 0, box.SelectionLength)
            End Get
        End Property

        ''' <summary>Index of the current column (0 without a current cell).</summary>
        Public ReadOnly Property Col As Integer
            Get
                Return Math.Max(0, CurrentCellAddress.X)
            End Get
        End Property

        ''' <summary>Index of the current row (0 without a current cell).</summary>
        Public Property Row As Integer
            Get
                Return Math.Max(0, CurrentCellAddress.Y)
            End Get
            Set(value As Integer)
                If value < 0 OrElse value >= Rows.Count Then Return
                Dim c As Integer = CurrentCellAddress.X
                If c < 0 OrElse Not MyBase.Columns(c).Visible Then
                    Dim first As DataGridViewColumn = MyBase.Columns.GetFirstColumn(DataGridViewElementStates.Visible)
                    If first Is Nothing Then Return
                    c = first.Index
                End If
                CurrentCell = Rows(value).Cells(c)
            End Set
        End Property

        ''' <summary>Rows of data, without the add-new row.</summary>
        Public Shadows ReadOnly Property RowCount As Integer
            Get
                Return MyBase.RowCount - If(NewRowIndex >= 0, 1, 0)
            End Get
        End Property

        ''' <summary>Deletes the current row (not the add-new row).</summary>
        Public Sub Delete()
            Dim r As Integer = CurrentCellAddress.Y
            If r < 0 OrElse r = NewRowIndex Then Return
            If IsCurrentCellInEditMode Then EndEdit()
            Dim drv As DataRowView = TryCast(Rows(r).DataBoundItem, DataRowView)
            If drv IsNot Nothing Then
                drv.Delete()
            Else
                Rows.RemoveAt(r)
            End If
        End Sub

        ''' <summary>Binds the grid; without holdFields (or without columns) one column per field is made.</summary>
        Public Sub SetDataBinding(dataSource As Object, dataMember As String, holdFields As Boolean)
            If Not holdFields OrElse _columns.Count = 0 Then
                _columns.Clear()
                If dataSource IsNot Nothing Then
                    For Each p As ComponentModel.PropertyDescriptor In ItemProperties(dataSource, dataMember)
                        _columns.Add(New C1DataColumn With {.DataField = p.Name, .Caption = p.Name})
                    Next
                End If
            End If
            MyBase.DataMember = If(dataMember, String.Empty)
            MyBase.DataSource = dataSource
            RebuildColumns()
        End Sub

        ''' <summary>Remakes the DataGridView columns from the C1 columns (their kind depends on the bound field type).</summary>
        Friend Sub RebuildColumns()
            If _rebuilding Then Return
            _rebuilding = True
            Try
                If IsCurrentCellInEditMode Then CancelEdit()
                MyBase.Columns.Clear()
                For Each c As C1DataColumn In _columns
                    c.GridColumn = MakeColumn(c)
                    MyBase.Columns.Add(c.GridColumn)
                    c.Display.Apply()
                Next
            Finally
                _rebuilding = False
            End Try
        End Sub

        Private Function MakeColumn(c As C1DataColumn) As DataGridViewColumn
            Dim t As Type = FieldType(c.DataField)
            Dim gc As DataGridViewColumn
            If t Is GetType(Boolean) Then
                gc = New DataGridViewCheckBoxColumn()
            ElseIf c.ValueItems.Presentation = PresentationEnum.ComboBox AndAlso c.ValueItems.Values.Count > 0 Then
                Dim cb As New DataGridViewComboBoxColumn() With {.CellTemplate = New ValueItemComboCell()}
                Dim items As New List(Of KeyValuePair(Of Object, String))
                For Each item As ValueItem In c.ValueItems.Values
                    Dim shown As Object = If(c.ValueItems.Translate, item.DisplayValue, item.Value)
                    items.Add(New KeyValuePair(Of Object, String)(ToFieldType(item.Value, t), Convert.ToString(shown)))
                Next
                cb.ValueMember = "Key"
                cb.DisplayMember = "Value"
                cb.DataSource = items
                gc = cb
            ElseIf c.Display.ButtonText Then
                gc = New DataGridViewButtonColumn()
            Else
                gc = New DataGridViewTextBoxColumn()
            End If
            gc.DataPropertyName = c.DataField
            gc.HeaderText = c.Caption
            gc.MinimumWidth = 2
            gc.SortMode = SortMode()
            Return gc
        End Function

        Private Function FieldType(name As String) As Type
            If MyBase.DataSource Is Nothing OrElse String.IsNullOrEmpty(name) Then Return Nothing
            Dim p As ComponentModel.PropertyDescriptor = ItemProperties(MyBase.DataSource, MyBase.DataMember).Find(name, True)
            Return If(p Is Nothing, Nothing, p.PropertyType)
        End Function

        Private Shared Function ItemProperties(dataSource As Object, dataMember As String) As ComponentModel.PropertyDescriptorCollection
            Return ListBindingHelper.GetListItemProperties(ListBindingHelper.GetList(dataSource, If(dataMember, String.Empty)))
        End Function

        Private Shared Function ToFieldType(v As Object, t As Type) As Object
            If t Is Nothing OrElse v Is Nothing Then Return v
            Try
                Return Convert.ChangeType(v, t)
            Catch ex As Exception
                Return v
            End Try
        End Function

        Private Function SortMode() As DataGridViewColumnSortMode
            Return If(_allowSort, DataGridViewColumnSortMode.Automatic, DataGridViewColumnSortMode.NotSortable)
        End Function

        Private Sub ApplyRowStyles()
            RowsDefaultCellStyle.BackColor = Styles("EvenRow").BackColor
            AlternatingRowsDefaultCellStyle.BackColor = If(_alternatingRows, Styles("OddRow").BackColor, Color.Empty)
        End Sub

        Private Sub ApplyScrollBars()
            Dim v As Boolean = VScrollBar.Style <> ScrollBarStyleEnum.None
            Dim h As Boolean = HScrollBar.Style <> ScrollBarStyleEnum.None
            ScrollBars = If(v, If(h, System.Windows.Forms.ScrollBars.Both, System.Windows.Forms.ScrollBars.Vertical),
                            If(h, System.Windows.Forms.ScrollBars.Horizontal, System.Windows.Forms.ScrollBars.None))
        End Sub

        ''' <summary>The text box editing the column's current cell, if any.</summary>
        Private Function EditingBox(c As C1DataColumn) As TextBox
            If c.GridColumn Is Nothing OrElse Not IsCurrentCellInEditMode OrElse CurrentCellAddress.X <> c.GridColumn.Index Then Return Nothing
            Return TryCast(EditingControl, TextBox)
        End Function

        Friend Function GetCellValue(c As C1DataColumn) As Object
            Dim box As TextBox = EditingBox(c)
            If box IsNot Nothing Then Return box.Text
            Dim r As Integer = CurrentCellAddress.Y
            If c.GridColumn Is Nothing OrElse r < 0 Then Return DBNull.Value
            Return If(Rows(r).Cells(c.GridColumn.Index).Value, DBNull.Value)
        End Function

        Friend Sub SetCellValue(c As C1DataColumn, value As Object)
            Dim box As TextBox = EditingBox(c)
            If box IsNot Nothing Then
                box.Text = Convert.ToString(value)
                ' A value set by BeforeColUpdate is written once the edit ends (the text read before may be committed).
                If _updating Then _updateValue = New Tuple(Of Object)(value)
                Return
            End If
            Dim r As Integer = CurrentCellAddress.Y
            If c.GridColumn Is Nothing OrElse r < 0 Then Return
            Rows(r).Cells(c.GridColumn.Index).Value = value
        End Sub

        Protected Overrides Sub OnDataSourceChanged(e As EventArgs)
            MyBase.OnDataSourceChanged(e)
            RebuildColumns()
        End Sub

#Region "Rows added by the user (Mono 6.8's own new-row handling adds an empty record and loses the typed one)"

        Private _manager As CurrencyManager

        Private ReadOnly Property Bound As Boolean
            Get
                Return _manager IsNot Nothing AndAlso MyBase.DataSource IsNot Nothing
            End Get
        End Property

        Protected Overrides Sub OnDataBindingComplete(e As DataGridViewBindingCompleteEventArgs)
            If _manager IsNot Nothing Then RemoveHandler _manager.ListChanged, AddressOf DropDuplicateRow
            _manager = CType(BindingContext(MyBase.DataSource, MyBase.DataMember), CurrencyManager)
            AddHandler _manager.ListChanged, AddressOf DropDuplicateRow
            MyBase.OnDataBindingComplete(e)
        End Sub

        ''' <summary>Mono's DataView raises ItemAdded again when a new record is committed, and the grid adds a second row for it.</summary>
        Private Sub DropDuplicateRow(sender As Object, e As ComponentModel.ListChangedEventArgs)
            Dim last As Integer = Rows.Count - If(AllowUserToAddRows, 2, 1)
            If Bound AndAlso e.ListChangedType = ComponentModel.ListChangedType.ItemAdded AndAlso last >= _manager.Count Then Rows.RemoveAt(last)
        End Sub

        ''' <summary>Entering the new row adds no record (Mono's AddNew here runs twice).</summary>
        Protected Overrides Sub OnUserAddedRow(e As DataGridViewRowEventArgs)
            If Not Bound Then MyBase.OnUserAddedRow(e)
        End Sub

        ''' <summary>The first edit in the new row adds the record, above the new row, and edits it.</summary>
        Protected Overrides Sub OnCellBeginEdit(e As DataGridViewCellCancelEventArgs)
            If Bound AndAlso e.RowIndex = NewRowIndex Then
                e.Cancel = True
                _manager.AddNew()
                BeginEdit(True)
            Else
                MyBase.OnCellBeginEdit(e)
            End If
        End Sub

        ''' <summary>Moving into the new row commits the record left.</summary>
        Protected Overrides Function SetCurrentCellAddressCore(columnIndex As Integer, rowIndex As Integer, setAnchorCellAddress As Boolean, validateCurrentCell As Boolean, throughMouseClick As Boolean) As Boolean
            If Bound AndAlso rowIndex >= 0 AndAlso rowIndex = NewRowIndex AndAlso (CurrentCell Is Nothing OrElse CurrentCell.RowIndex <> rowIndex) Then
                If Not EndEdit() Then Return False
                _manager.EndCurrentEdit()
                _manager.Position = _manager.Count - 1
            End If
            Return MyBase.SetCurrentCellAddressCore(columnIndex, rowIndex, setAnchorCellAddress, validateCurrentCell, throughMouseClick)
        End Function

#End Region

        Protected Overrides Sub OnCellEndEdit(e As DataGridViewCellEventArgs)
            Dim pending As Tuple(Of Object) = _updateValue
            _updateValue = Nothing
            If pending IsNot Nothing AndAlso e.RowIndex >= 0 AndAlso e.RowIndex < Rows.Count Then Rows(e.RowIndex).Cells(e.ColumnIndex).Value = pending.Item1
            MyBase.OnCellEndEdit(e)
        End Sub

        Protected Overrides Sub OnKeyDown(e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
            If Not e.Handled Then MyBase.OnKeyDown(e)
        End Sub

        Protected Overrides Sub OnKeyPress(e As KeyPressEventArgs)
            RaiseEvent KeyPress(Me, e)
            If e.KeyChar = ChrW(0) Then e.Handled = True
            If Not e.Handled Then MyBase.OnKeyPress(e)
        End Sub

        Protected Overrides Sub OnEditingControlShowing(e As DataGridViewEditingControlShowingEventArgs)
            MyBase.OnEditingControlShowing(e)
            RemoveHandler e.Control.KeyDown, AddressOf EditorKeyDown
            RemoveHandler e.Control.KeyPress, AddressOf EditorKeyPress
            AddHandler e.Control.KeyDown, AddressOf EditorKeyDown
            AddHandler e.Control.KeyPress, AddressOf EditorKeyPress
        End Sub

        Private Sub EditorKeyDown(sender As Object, e As KeyEventArgs)
            RaiseEvent KeyDown(Me, e)
        End Sub

        Private Sub EditorKeyPress(sender As Object, e As KeyPressEventArgs)
            RaiseEvent KeyPress(Me, e)
            If e.KeyChar = ChrW(0) Then e.Handled = True
        End Sub

        Protected Overrides Sub OnCellValidating(e As DataGridViewCellValidatingEventArgs)
            If IsCurrentCellInEditMode AndAlso e.RowIndex >= 0 AndAlso e.ColumnIndex >= 0 AndAlso e.ColumnIndex < _columns.Count AndAlso
               (IsCurrentCellDirty OrElse Convert.ToString(e.FormattedValue) <> Convert.ToString(Rows(e.RowIndex).Cells(e.ColumnIndex).FormattedValue)) Then
                ' (Mono does not always mark a typed cell dirty, hence the text comparison.)
                Dim a As New BeforeColUpdateEventArgs(e.ColumnIndex, _columns(e.ColumnIndex), Rows(e.RowIndex).Cells(e.ColumnIndex).Value)
                _updating = True
                Try
                    RaiseEvent BeforeColUpdate(Me, a)
                Finally
                    _updating = False
                End Try
                If a.Cancel Then
                    e.Cancel = True
                    _updateValue = Nothing
                End If
            End If
            MyBase.OnCellValidating(e)
        End Sub

        Protected Overrides Sub OnCellClick(e As DataGridViewCellEventArgs)
            MyBase.OnCellClick(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= _columns.Count Then Return
            If Not _columns(e.ColumnIndex).Display.ButtonText Then Return
            If CurrentCellAddress.X <> e.ColumnIndex OrElse CurrentCellAddress.Y <> e.RowIndex Then CurrentCell = Rows(e.RowIndex).Cells(e.ColumnIndex)
            RaiseEvent ButtonClick(Me, New ColEventArgs(e.ColumnIndex, _columns(e.ColumnIndex)))
            InvalidateCell(e.ColumnIndex, e.RowIndex)
        End Sub

        Protected Overrides Sub OnCellFormatting(e As DataGridViewCellFormattingEventArgs)
            MyBase.OnCellFormatting(e)
            If e.RowIndex < 0 OrElse e.ColumnIndex < 0 OrElse e.ColumnIndex >= _columns.Count Then Return
            Dim c As C1DataColumn = _columns(e.ColumnIndex)
            If Not c.Display.Style.BackColor.IsEmpty Then e.CellStyle.BackColor = c.Display.Style.BackColor
            If Not TypeOf c.GridColumn Is DataGridViewCheckBoxColumn Then
                Dim shown As String = TryCast(c.ValueItems.Translated(e.Value), String)
                If shown IsNot Nothing Then
                    e.Value = shown
                    e.FormattingApplied = True
                End If
            End If
        End Sub

        ''' <summary>A typed value the column cannot take is told with the reason; other errors (an unknown combo value) pass silently.</summary>
        Protected Overrides Sub OnDataError(displayErrorDialogIfNoHandler As Boolean, e As DataGridViewDataErrorEventArgs)
            If (e.Context And (DataGridViewDataErrorContexts.Parsing Or DataGridViewDataErrorContexts.Commit)) <> 0 Then MessageBox.Show(e.Exception.Message, Caption, MessageBoxButtons.OK, MessageBoxIcon.Error)
            MyBase.OnDataError(False, e)
        End Sub

    End Class

    ''' <summary>Combo cell that turns the chosen text back into its value (Mono's own cell parses the text as the value).</summary>
    Friend Class ValueItemComboCell
        Inherits DataGridViewComboBoxCell

        Public Overrides Function ParseFormattedValue(formattedValue As Object, cellStyle As DataGridViewCellStyle, formattedValueTypeConverter As ComponentModel.TypeConverter, valueTypeConverter As ComponentModel.TypeConverter) As Object
            Dim owner As DataGridViewComboBoxColumn = TryCast(OwningColumn, DataGridViewComboBoxColumn)
            Dim items As List(Of KeyValuePair(Of Object, String)) = If(owner Is Nothing, Nothing, TryCast(owner.DataSource, List(Of KeyValuePair(Of Object, String))))
            If items IsNot Nothing Then
                For Each item As KeyValuePair(Of Object, String) In items
                    If item.Value = Convert.ToString(formattedValue) Then Return item.Key
                Next
            End If
            Return MyBase.ParseFormattedValue(formattedValue, cellStyle, formattedValueTypeConverter, valueTypeConverter)
        End Function
    End Class

End Namespace
