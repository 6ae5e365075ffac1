' Builds an About dialog in code during Load: a logo on the left and a framed PictureBox, picInfo,
' holding caption and value label pairs for the product name, version, release with build date,
' vendor, web site and mail, plus two update links. Each control is placed from the ones laid out
' before it, so the With blocks must keep their order. The form stays hidden until the layout is
' done, then is sized around its button and centred. Clicking the update-check link can set
' SoftwareEnd to True and close the form, while Enter or the OK button just close it.
Imports Configurazioni
Imports FunzioniComuni
Imports System.Windows.Forms

''' <summary>
''' picLogo and ConfigurazioniSoftware are not declared in this class, and Load needs both to be
''' ready before it runs.
''' </summary>
Public Class About
    Inherits MyForm

    ''' <summary>
    ''' Shared by Load and the update-check click handler, which both ask it whether the web site
    ''' can be reached before doing any online work.
    ''' </summary>
    Private ReadOnly FunzioniWeb As New GestioneWeb
    Private ReadOnly picInfo As New PictureBox
    ''' <summary>
    ''' In Visual Basic, a declaration naming several variables with As New gives each name its own
    ''' new instance, so every label here is a separate control.
    ''' </summary>
    Private ReadOnly lblSoftware, lblVersione, lblRelease, lblAzienda As New MyLabel(1)
    Private ReadOnly txtVersione, txtRelease, txtAzienda As New MyLabel(1)
    Private ReadOnly lblSito, lblMail As New MyLabel(1)
    Private ReadOnly txtSito, txtMail, txtUpdates_Check, txtUpdates_List As New MyLinkLabel
    ''' <summary>
    ''' Stays False unless the update check in txtUpdates_Check_LinkClicked returns True. It is
    ''' public so the code that opened the dialog can read it after the form closes.
    ''' </summary>
    Property SoftwareEnd As Boolean
    Private ReadOnly btnOK As New MyButton(1)
    Private Sub About_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' These controls are fields declared without WithEvents, so their handlers are attached
        ' here by hand, once on each Load of this instance.
        AddHandler Me.txtUpdates_Check.LinkClicked, AddressOf txtUpdates_Check_LinkClicked
        AddHandler Me.txtUpdates_List.LinkClicked, AddressOf txtUpdates_List_LinkClicked
        AddHandler btnOK.Click, AddressOf btnOK_Click
        ' The form is hidden while its controls are created and moved, and is shown again only at
        ' the end of Load.
        Me.Visible = False
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(92)


        'aggiunto inserimento logo
        With Me.picLogo
            ' Every design pixel value is multiplied by the global height or width factor so the
            ' layout follows screen scaling. With a factor of 1.5 the logo becomes 300 by 300.
            .Top = 20 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Width = 200 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .Height = 200 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .SizeMode = PictureBoxSizeMode.Zoom
            .BorderStyle = BorderStyle.Fixed3D
            Me.Controls.Add(Me.picLogo)
        End With
        '***************************************************
        'aggiunto per contenere il tutto e inserire cornice
        With picInfo
            .Top = Me.picLogo.Top
            ' picInfo sits 20 scaled pixels to the right of the logo. Its width and height are set
            ' only near the end of Load, once the position of its last child is known.
            .Left = Me.picLogo.Left + Me.picLogo.Width + 20 * MyGlobalScreen_Width_FattoreMoltiplicativo
            .BorderStyle = BorderStyle.Fixed3D
            Me.Controls.Add(picInfo)
        End With

        With Me.lblSoftware
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 20 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            ' Doubles the label's current height and then scales it for the title row. lblVersione
            ' and every later row are stacked below this height.
            .Height = .Height * 2 * MyGlobalScreen_Height_FattoreMoltiplicativo 'per il titolo
            .Text = ConfigurazioniSoftware.Constants.Application.NomeSoftware
            .Top = 10 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
            ' The title width is 85 percent of the active monitor's bounds height and sets the
            ' full inner width of the panel. On a monitor 1080 high it is 918.
            .Width = MyUiScale.ActiveMonitor.Bounds.Height * 0.85
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8
            picInfo.Controls.Add(Me.lblSoftware)
        End With

        With Me.lblVersione
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione)

            .Top = lblSoftware.Top + lblSoftware.Height + 20 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            ' Caption column width is half the monitor bounds height. The later caption labels
            ' copy it through lblVersione.Width.
            .Width = MyUiScale.ActiveMonitor.Bounds.Height * 0.5
            .Height = .Height * 1.3
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.lblVersione)
        End With

        With Me.txtVersione
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .Text = ConfigurazioniSoftware.Constants.Application.Versione

            .Top = lblVersione.Top
            .Left = lblVersione.Left + lblVersione.Width + 15 * MyGlobalScreen_Width_FattoreMoltiplicativo
            ' The value column runs from its own left edge to lblSoftware's right edge. With
            ' factors of 1 and a 1080-high monitor, left = 10 + 540 + 15 = 565 and the right edge
            ' is 10 + 918 = 928, so width = 363. txtRelease, txtAzienda, txtSito and txtMail copy
            ' this left and width, so txtVersione must be laid out first.
            .Width = lblSoftware.Left + lblSoftware.Width - .Left
            .Height = lblVersione.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.txtVersione)
        End With

        With Me.lblRelease
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(88)

            .Top = lblVersione.Top + lblVersione.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblVersione.Width
            .Height = Me.lblVersione.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.lblRelease)
        End With

        With Me.txtRelease
            Dim strPercorsoEseguibile As String
            Dim FileNfo As IO.FileInfo
            Dim strData As String
            Dim datData As Date

            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue


            ' GetEntryAssembly can return Nothing, for instance under an unmanaged host, so the
            ' WinForms executable path is used instead.
            If System.Reflection.Assembly.GetEntryAssembly IsNot Nothing Then
                strPercorsoEseguibile = System.Reflection.Assembly.GetEntryAssembly.Location
            Else
                strPercorsoEseguibile = Application.ExecutablePath
            End If
            FileNfo = New System.IO.FileInfo(strPercorsoEseguibile)

            ' If the executable file can't be found, today's date is shown in place of a build
            ' date, so the release text always carries a date.
            If Not FileNfo.Exists Then
                datData = System.DateTime.Now
                strData = datData.ToShortDateString
            Else
                datData = FileNfo.LastWriteTime
                ' ToShortDateString formats the date in the current culture.
                strData = datData.ToShortDateString
            End If
            ' The text is the release constant followed by the date in parentheses.
            .Text = ConfigurazioniSoftware.Constants.Application.Release & " (" & strData & ")"

            .Top = Me.lblRelease.Top
            .Left = txtVersione.Left
            .Width = txtVersione.Width
            .Height = lblVersione.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.txtRelease)
        End With

        With Me.lblAzienda
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(89)

            .Top = lblRelease.Top + lblRelease.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblVersione.Width
            .Height = Me.lblVersione.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.lblAzienda)
        End With

        With Me.txtAzienda
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .Text = "examplevendor"

            .Top = Me.lblAzienda.Top
            .Left = Me.txtVersione.Left
            .Width = Me.txtVersione.Width
            .Height = Me.lblVersione.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.txtAzienda)
        End With

        With Me.lblSito
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 16 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(90)

            .Top = lblAzienda.Top + lblAzienda.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblVersione.Width
            ' Makes the row half again as tall. txtSito, lblMail and txtMail all copy
            ' lblSito.Height, so this sets the height of both link rows.
            .Height = .Height * 1.5
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            picInfo.Controls.Add(Me.lblSito)
        End With

        With Me.txtSito
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .Text = "www.examplevendor.example"
            .Cursor = Cursors.Hand

            .Top = lblSito.Top
            .Left = Me.txtVersione.Left
            .Width = Me.txtVersione.Width
            .Height = lblSito.Height
            .TextAlign = ContentAlignment.MiddleCenter
            .MsgConnessione = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione)
            ' LinguaUtente is compared with the exact uppercase word, so any other value,
            ' including a lowercase spelling, takes the Else branch.
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ' Links(0) is the link the LinkLabel holds over its text. Its LinkData carries the
                ' target instead of the shown text, and Italian users get the /it/ path added.
                .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl & "/it/"
            Else
                .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl
            End If

            picInfo.Controls.Add(Me.txtSito)
        End With


        With Me.lblMail
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(91)

            .Top = Me.lblSito.Top + Me.lblSito.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblVersione.Width
            .Height = Me.lblSito.Height
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
            .BackgroundStyle.PaddingTop = 8

            Me.picInfo.Controls.Add(Me.lblMail)
        End With

        With Me.txtMail
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .Text = "support@examplevendor.example"
            .Cursor = Cursors.Hand

            .Top = Me.lblMail.Top
            .Left = Me.txtVersione.Left
            .Width = Me.txtVersione.Width
            .Height = Me.lblSito.Height
            .TextAlign = ContentAlignment.MiddleCenter

            ' The link target comes from the support constant, not from the address shown as text.
            .Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebSupport

            picInfo.Controls.Add(Me.txtMail)
        End With


        '###### Check for updates
        With Me.txtUpdates_Check
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(787)
            .Cursor = Cursors.Hand

            ' Placed 15 scaled pixels below the mail row, a wider gap than the 5 used between data
            ' rows, and spans the full title width.
            .Top = Me.lblMail.Top + Me.lblMail.Height + 15 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblSoftware.Width
            .Height = .Height * 1.5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            'la seguente riga e' da commentare quando non usa il check degli aggiornamenti
            If FunzioniWeb.WebSiteIsAvailable Then
                'la cosa è discutibile, visto che la versione php passa la chiave e permette di validare l'utenza,
                'la versione vb e vecchia di aver mollato imho.
                'se la cosa mi esplode in mano ce ne occupiamo
                Dim clsUpd As New AssistenzaSoftware With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
                ' The link appears only when the site answers and the assistance check returns
                ' True. Both calls run synchronously inside Load, so the dialog stays hidden until
                ' they return.
                .Visible = clsUpd.CheckHasAssistenza()
            Else
                .Visible = False
            End If
            Me.picInfo.Controls.Add(Me.txtUpdates_Check)
        End With

        With Me.txtUpdates_List
            .AutoSize = False
            .Font = New System.Drawing.Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point)
            .ForeColor = System.Drawing.Color.Blue
            .TextAlign = ContentAlignment.MiddleCenter
            .Text = ConfigurazioniSoftware.DescrizioniInLingua(788)
            .Cursor = Cursors.Hand

            .Top = Me.txtUpdates_Check.Top + Me.txtUpdates_Check.Height + 5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            .Left = Me.lblSoftware.Left
            .Width = Me.lblSoftware.Width
            .Height = .Height * 1.5 * MyGlobalScreen_Height_FattoreMoltiplicativo
            ' Hidden for every language at first. The block after this With shows it again only
            ' for Italian.
            .Visible = False
            'La parte che segue va cancellata quando la versione online entra in operatività !! (per ora toglie solo l'HyperLink ma si puo' usare quella riga come descrizione dell'opzione di upgrade)
            picInfo.Controls.Add(Me.txtUpdates_List)
        End With

        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            Me.txtUpdates_List.Visible = True
        End If

        ' Panel width is the title's right edge plus a 10-pixel margin, so 928 + 10 = 938 in the
        ' example above.
        picInfo.Width = lblSoftware.Left + lblSoftware.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ' For Italian the panel ends under the updates-list link. Otherwise it ends under the
            ' check link, whose row is counted even when that link is hidden.
            picInfo.Height = txtUpdates_List.Top + txtUpdates_List.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo
        Else
            picInfo.Height = txtUpdates_Check.Top + txtUpdates_Check.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo
        End If
        btnOK.IndiceDescrizione = 46
        Me.Controls.Add(btnOK)
        '###### Pulsanti normali
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        ' The button is aligned to picInfo's right edge using the width it has after
        ' ConfigurazioneStandardOggetti has run on the form, so this line and the next must stay
        ' after that call.
        btnOK.Left = picInfo.Left + picInfo.Width - btnOK.Width
        btnOK.Top = picInfo.Top + picInfo.Height + 15 * MyGlobalScreen_Height_FattoreMoltiplicativo
        ' The form is sized around the button, its right- and bottom-most control, with 30 and 45
        ' scaled pixels of margin. CenterToActiveScreen then works from this final size.
        Me.Width = btnOK.Left + btnOK.Width + 30 * MyGlobalScreen_Width_FattoreMoltiplicativo
        Me.Height = btnOK.Top + btnOK.Height + 45 * MyGlobalScreen_Height_FattoreMoltiplicativo
        Me.CenterToActiveScreen()
        Me.Visible = True

    End Sub

    Private Sub About_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles MyBase.KeyPress
        ' Enter closes the dialog, the same as the OK button.
        If e.KeyChar = ChrW(Keys.Enter) Then
            Me.Close()
        End If
    End Sub

    Private Sub txtUpdates_Check_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)

        ' Availability is tested again at click time, because the site may have become unreachable
        ' since Load.
        If Not FunzioniWeb.WebSiteIsAvailable Then
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(.Constants.Messages.Connessione), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End With
        Else
            Dim objUpdates As New SoftwareUpdate With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
            ' False from the update check shows an information message. True marks the software
            ' for ending and closes the dialog.
            If Not objUpdates.CheckForNewUpdates(True) Then 'così effettua comunque il check della disponibilità degli upgrades
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(155), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                ' Set before Close so it is already True when the caller regains control.
                Me.SoftwareEnd = True
                Me.Close()
            End If
        End If
    End Sub

    Private Sub txtUpdates_List_LinkClicked(ByVal sender As System.Object, ByVal e As System.Windows.Forms.LinkLabelLinkClickedEventArgs)
        With ConfigurazioniSoftware
            ' Repeats the language test because this link is shown only to Italian users. For any
            ' other language the click does nothing.
            If .CurrentOptions.LinguaUtente = "ITALIANO" Then
                System.Diagnostics.Process.Start("http://" & .Constants.Site.WebUrl & "/it/" & .Constants.Application.NomeSoftware & "-aggiornamenti.htm")
            End If
        End With
    End Sub

    Private Sub btnOK_Click(ByVal sender As Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub
End Class
