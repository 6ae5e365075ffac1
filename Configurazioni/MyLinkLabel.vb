' A LinkLabel that, when clicked, opens its target either as a web address in the default browser
' or as a new mail message.
Option Explicit On
Option Strict On
Imports FunzioniComuni

Public Class MyLinkLabel
    Inherits LinkLabel

    Public Sub New()
        MyBase.New()

        Me.objTextLink = Nothing
        Me.AutoSize = True
        Me.Text = String.Empty
        Me.Font = MyObjDefinition.FontStd.Label
        Me.TextAlign = ContentAlignment.TopLeft
        Me.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline

    End Sub


    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer
    Public Property MsgConnessione As String

    Private Sub MyLinkLabel_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles MyBase.LinkClicked

        ' When objTextLink is set, its current text replaces the link data on every click. An
        ' empty text box stops the click, and so does missing LinkData when no text box is set.
        If Me.objTextLink Is Nothing Then
            If e.Link.LinkData Is Nothing Then Exit Sub
        Else
            If Me.objTextLink.Text.Length <= 0 Then Exit Sub
            e.Link.LinkData = Me.objTextLink.Text
        End If

        Me.Links(Me.Links.IndexOf(e.Link)).Visited = True

        Dim Percorso As String = CType(e.Link.LinkData, String)
        If Percorso.StartsWith("www") OrElse Percorso.StartsWith("http:") OrElse Percorso.StartsWith("https:") Then
            Dim Linkaction As String = Percorso
            If Not Percorso.StartsWith("http") Then Linkaction = String.Format("http://{0}", Percorso)

            Dim GestWeb As New GestioneWeb()
            ' The browser is launched only when the GestioneWeb availability check succeeds;
            ' otherwise MsgConnessione is shown as an error.
            If GestWeb.WebSiteIsAvailable Then
                System.Diagnostics.Process.Start(Linkaction)
            Else
                MessageBox.Show(Me.MsgConnessione, String.Empty, MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        Else
            ' Any other value is treated as an email address, and the subject is filled from the
            ' application name, version and release.
            System.Diagnostics.Process.Start(String.Format("mailto:{0}?subject={1} - {2} {3}", Percorso, MyObjDefinition.Constants.Application.NomeSoftware, MyObjDefinition.Constants.Application.Versione, MyObjDefinition.Constants.Application.Release))
        End If

    End Sub

    Public Property objTextLink As MyTextBox
End Class
