''' <summary>
''' Three button-style column types built on MyDataGridTextColumn, and each constructor makes its
''' column centered, locked and narrow. The delete-row and file-search columns are 20 times the
''' global width factor wide. The file-search and file-open columns also hold a files path and a
''' MyColFile text column, which other code sets and reads.
''' </summary>
Public Class MyDataGridDeleteRowColumn
	Inherits MyDataGridTextColumn

	Public Sub New()
		Me.Allineamento = valAllineamento.Centro
		Me.ButtonStyle = True
		Me.Locked = True
		Me.Width = 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
	End Sub

End Class
Public Class MyDataGridFileSearchColumn
	Inherits MyDataGridTextColumn

	Public Property OpenFileDialogTitle As String
	Public Property FilesPath As String
	Public Property FilesPath_UserLastSelected As String = String.Empty
	Public Property MyColFile As MyDataGridTextColumn

	Public Sub New()
		Me.Allineamento = valAllineamento.Centro
		Me.ButtonStyle = True
		Me.Locked = True
		Me.Width = 20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo
	End Sub

End Class
Public Class MyDataGridFileOpenColumn
	Inherits MyDataGridTextColumn

	Private _filesPath As String
	Public Property FilesPath() As String
		Get
			Return _filesPath
		End Get
		Set(ByVal value As String)
			_filesPath = value
		End Set
	End Property
	Public Property MyColFile() As MyDataGridTextColumn

	Public Sub New()
		Me.Allineamento = valAllineamento.Centro
		Me.ButtonStyle = True
		Me.Locked = True
		' This width follows the active monitor height instead of the width factor: a monitor 1080
		' pixels high gives 1080 * 0.03 = 32.4.
		Me.Width = MyUiScale.ActiveMonitor.Bounds.Height * 0.03
	End Sub

End Class
