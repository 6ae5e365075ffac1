Imports VIBlend.Utilities

''' <summary>
''' Classe che identifica il controllo attivo
''' </summary>
''' <remarks></remarks>
Public Class clsActiveControl
	Public Oggetto As Control
	Public OldValue As String
End Class

''' <summary>
''' Helper per l'impostazione dei controlli UI da codice
''' </summary>
''' <remarks></remarks>
<CLSCompliant(False)> _
Public Module MyUiHelpers

	''' <summary>
	''' Oggetto che identifica il controllo con il focus
	''' </summary>
	Public ReadOnly uiObjActiveControl As New clsActiveControl

	''' <summary>
	''' Tema dei controlli UI della piattaforma
	''' </summary>
	Public ReadOnly uiTheme As ControlTheme = ControlTheme.GetDefaultTheme(VIBlend.Utilities.VIBLEND_THEME.METROBLUE)
	Public ReadOnly uiRoundedCornersRadius As Integer = 6
	Public ReadOnly uiCheckedStandardColor As Color = Color.Green

	''' <summary>
	''' Applica lo sfondo personalizzato (qualora configurato) al controllo indicato
	''' </summary>
	''' <param name="objControl"></param>
	''' <remarks></remarks>
	Public Sub ApplyBackground(ByVal objControl As Control)

		' The picture is Sfondo.jpg in the current working directory, so it depends on where the
		' program was started. It is read from disk again on every call.
		Dim imgSfondo As Image = Nothing
		If System.IO.File.Exists(String.Format("{0}\Sfondo.jpg", My.Computer.FileSystem.CurrentDirectory)) Then
			imgSfondo = Image.FromFile(String.Format("{0}\Sfondo.jpg", My.Computer.FileSystem.CurrentDirectory))
		Else
			imgSfondo = Nothing
		End If

		With objControl
			If Not imgSfondo Is Nothing Then

				' PictureBox and MyTextBox controls are deliberately left without a background
				' picture.
				If TypeOf objControl Is MyForm Then
					'Impostazione del BackgroundImage
					.BackgroundImage = imgSfondo
					.BackgroundImageLayout = ImageLayout.Stretch
				ElseIf TypeOf objControl Is MyLabel Then
					'Impostazione del BackgroundImage
					Dim objLabel = CType(objControl, MyLabel)
					' On a MyLabel the picture is set through BackgroundStyle, not through the
					' control's own BackgroundImage.
					objLabel.BackgroundStyle.BackgroundImage = imgSfondo
					objLabel.BackgroundImageLayout = ImageLayout.Stretch
				ElseIf TypeOf objControl Is PictureBox OrElse TypeOf objControl Is MyTextBox Then
				Else
					'Impostazione del BackgroundImage
					.BackgroundImage = imgSfondo
					.BackgroundImageLayout = ImageLayout.Stretch
				End If
			Else
				' With no picture, only a MyPanel changes: it copies its parent's BackColor. The
				' parent must already be set, otherwise this fails.
				If TypeOf objControl Is MyPanel Then
					'Impostare trasparente lo sfondo del pannello
					Dim objPanel = CType(objControl, MyPanel)
					objPanel.BackColor = objControl.Parent.BackColor
					' The frame is shown when Tag is Nothing or does not start with "NOBORDER".
					' The comparison is case-sensitive.
					If objPanel.Tag Is Nothing OrElse Not objPanel.Tag.ToString.StartsWith("NOBORDER") Then
						objPanel.GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Visible
					End If
				End If
			End If
		End With

	End Sub
End Module
