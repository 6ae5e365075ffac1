' Extends the Telerik RadGridView with a standard look and handles clicks on file search columns.
' The look includes scaled row and header heights, no row header, alternating LightCyan rows, no
' grouping or sorting, full-row selection and a blank new row at the bottom. A click on a file
' search column opens a file dialog and copies the chosen file into the column's FilesPath when no
' file of that name is there yet. It then writes the bare file name into the row's cell named by
' MyColFile. The position, MaxRow, VerticalHeading and MsgElimina properties are only stored.
Imports Telerik.WinControls.UI
Imports FunzioniComuni
Public Class MyDataGrid_New
    Inherits RadGridView
    Private ReadOnly FunzioniFiles As New GestioneFiles

    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _MaxRow As Integer
    Private _VerticalHeading As Boolean
    Private _MsgElimina As String

    Public Sub New()
        ' Columns must be added explicitly; none are created from the data source.
        AutoGenerateColumns = False
        Font = FontStd.GridRow
        '--Aumenta Altezza Row/Heading
        Me.TableElement.RowHeight = CType(Me.TableElement.RowHeight * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        ' Header height copies the already scaled row height, so both grow with the screen factor.
        Me.TableElement.TableHeaderHeight = Me.TableElement.RowHeight
        TableElement.RowHeaderColumnWidth = 0
        Me.EnableAlternatingRowColor = True
        Me.TableElement.AlternatingRowColor = Color.LightCyan
        Me.EnableGrouping = False

        SelectionMode = Telerik.WinControls.UI.GridViewSelectionMode.FullRowSelect
        MasterTemplate.AllowAddNewRow = True
        MasterTemplate.EnableSorting = False
        MasterTemplate.AddNewRowPosition = SystemRowPosition.Bottom
        ' A single space leaves the new row without its placeholder text.
        MasterTemplate.NewRowText = " "
    End Sub
    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Integer)
            _PosizioneRiga = Value
        End Set
    End Property
    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property
    Public Property MaxRow() As Integer
        Get
            Return _MaxRow
        End Get
        Set(ByVal Value As Integer)
            _MaxRow = Value
        End Set
    End Property
    Public Property VerticalHeading() As Boolean
        Get
            Return _VerticalHeading
        End Get
        Set(ByVal Value As Boolean)
            _VerticalHeading = Value
        End Set
    End Property
    Public Property MsgElimina() As String
        Get
            Return _MsgElimina
        End Get
        Set(ByVal Value As String)
            _MsgElimina = Value
        End Set
    End Property

    ''' <summary>
    ''' Bound to CellClick, so any click on a cell of a file search column opens the dialog, the new
    ''' row included.
    ''' </summary>
    Private Sub MyDataGrid_ButtonClick(ByVal sender As Object, ByVal e As Telerik.WinControls.UI.GridViewCellEventArgs) Handles Me.CellClick
        If (TypeOf e.Column Is MyDataGridFileSearchColumn_New) Then
            Dim myFileCol As MyDataGridFileSearchColumn_New = DirectCast(e.Column, MyDataGridFileSearchColumn_New)
            Dim FileDialog As New RadOpenFileDialog
            ' Only one file can be picked per click.
            FileDialog.MultiSelect = False
            FileDialog.OpenFileDialogForm.Text = myFileCol.OpenFileDialogTitle
            ' Start folder: FilesPath when the row already names a file. Otherwise the folder
            ' last picked from, or else the drive root of FilesPath.
            ' The new row and an empty cell hold Nothing.
            If Convert.ToString(e.Row.Cells(myFileCol.MyColFile.FieldName).Value).Trim.Length > 0 Then
                FileDialog.InitialDirectory = myFileCol.FilesPath
                FileDialog.FileName = e.Row.Cells(myFileCol.MyColFile.FieldName).Value.ToString.Trim
            Else
                If myFileCol.FilesPath_UserLastSelected.Length > 0 Then
                    FileDialog.InitialDirectory = myFileCol.FilesPath_UserLastSelected
                Else
                    FileDialog.InitialDirectory = IO.Path.GetPathRoot(myFileCol.FilesPath)
                End If
                FileDialog.FileName = String.Empty
            End If
            Dim myresult As DialogResult = FileDialog.ShowDialog
            If myresult = Windows.Forms.DialogResult.OK Then
                Me.Cursor = Cursors.WaitCursor
                Dim S As String
                For Each S In FileDialog.FileNames
                    If FileDialog.FileName.Length > 0 Then
                        Try
                            Dim myName As String = IO.Path.GetFileName(FileDialog.FileName)
                            ' An existing file of the same name in FilesPath is kept and only
                            ' referenced, so a different file with that name is never copied over
                            ' it.
                            If Not FunzioniFiles.File.TestaEsistenza(String.Format("{0}\{1}", myFileCol.FilesPath, myName)) Then
                                IO.File.Copy(FileDialog.FileName, String.Format("{0}\{1}", myFileCol.FilesPath, myName))
                            End If
                            ' Stores only the file name; the folder stays FilesPath.
                            e.Row.Cells(myFileCol.MyColFile.FieldName).Value = myName
                            ' Kept on the column, so it is shared by every row of the grid.
                            myFileCol.FilesPath_UserLastSelected = IO.Path.GetDirectoryName(FileDialog.FileName)
                        Catch ex As Exception
                            MessageBox.Show(ex.Message, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
                        End Try
                    End If
                Next
                ' Restored after the loop, also when the copy failed and the message was shown.
                Me.Cursor = Cursors.Default
            End If
            FileDialog.Dispose()
            FileDialog = Nothing
        End If
    End Sub

End Class
