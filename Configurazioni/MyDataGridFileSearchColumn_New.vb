' Read-only Telerik text column that the newer grid turns into a file picker when one of its cells
' is clicked. Its width is 20 times the global screen width factor, for example 30 with a factor
' of 1.5. It holds the dialog title, the folder FilesPath that picked files are copied into, the
' folder last picked from, and MyColFile, the column whose cell receives the file name.
Imports Telerik.WinControls.UI
Public Class MyDataGridFileSearchColumn_New
    Inherits MyDataGridTextColumn_New

    Private _OpenFileDialogTitle As String
    Private _FilesPath As String
    Private _FilesPath_UserLastSelected As String = String.Empty
    ''' <summary>
    ''' Must be set before a cell is clicked, since its FieldName names the cell that gets written.
    ''' </summary>
    Private _MyColFile As MyDataGridTextColumn_New

    Public Sub New()
        HeaderTextAlignment = ContentAlignment.MiddleCenter
        [ReadOnly] = True
        Width = 20 * MyGlobalScreen_Width_FattoreMoltiplicativo
    End Sub
    Public Property OpenFileDialogTitle() As String
        Get
            Return _OpenFileDialogTitle
        End Get
        Set(ByVal Value As String)
            _OpenFileDialogTitle = Value
        End Set
    End Property
    Public Property FilesPath() As String
        Get
            Return _FilesPath
        End Get
        Set(ByVal Value As String)
            _FilesPath = Value
        End Set
    End Property
    Public Property FilesPath_UserLastSelected() As String
        Get
            Return _FilesPath_UserLastSelected
        End Get
        Set(ByVal Value As String)
            _FilesPath_UserLastSelected = Value
        End Set
    End Property
    Public Property MyColFile() As MyDataGridTextColumn_New
        Get
            Return _MyColFile
        End Get
        Set(ByVal Value As MyDataGridTextColumn_New)
            _MyColFile = Value
        End Set
    End Property

End Class
