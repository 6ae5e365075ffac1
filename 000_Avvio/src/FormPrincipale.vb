Imports Configurazioni

''' <summary>
''' The main window, held in ConfigurazioniSoftware.frmAvvio: a menu that opens the program's
''' parts, each given ConfigurazioniSoftware.
''' </summary>
Public Class FormPrincipale
    Inherits MyForm

    Public Property GestioneLicenza As Licenza

    Private ReadOnly mnuPrincipale As New MyMenu
    Private ReadOnly mnuRegistrazione As New MyMenuItem With {.IndiceDescrizione = 66}
    Private ReadOnly mnuAbout As New MyMenuItem With {.IndiceDescrizione = 92}

    Private Sub FormPrincipale_Load(sender As Object, e As EventArgs) Handles MyBase.Load
        ConfigurazioniSoftware.DefinizioneObjStd(Me)
        Me.Text = ConfigurazioniSoftware.Constants.Application.NomeSoftware
        Me.WindowState = FormWindowState.Maximized
        Me.MaximizeBox = True

        mnuPrincipale.Dock = DockStyle.Top
        mnuPrincipale.Items.AddRange(New ToolStripItem() {mnuRegistrazione, mnuAbout})
        Me.Controls.Add(mnuPrincipale)
        AddHandler mnuRegistrazione.Click, AddressOf mnuRegistrazione_Click
        AddHandler mnuAbout.Click, AddressOf mnuAbout_Click

        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me)
    End Sub

    Private Sub mnuRegistrazione_Click(sender As Object, e As EventArgs)
        Using frm As New Registrazione.Registrazione With {.ConfigurazioniSoftware = ConfigurazioniSoftware, .GestioneLicenza = GestioneLicenza}
            frm.ShowDialog(Me)
        End Using
    End Sub

    Private Sub mnuAbout_Click(sender As Object, e As EventArgs)
        Using frm As New About.About With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
            frm.ShowDialog(Me)
        End Using
    End Sub

End Class
