Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports UnioneArchivi
Imports System.Windows.Forms
Imports Configurazioni
Imports System.Data.OleDb
Imports C1.Win.C1TrueDBGrid
Imports System.Drawing.Printing
Imports System.Environment
Imports System.Runtime.InteropServices
Imports FunzioniComuni

Partial Public Class Utilita
    Inherits Configurazioni.MyForm

#Region "Variabili"

    Private ReadOnly FunzioniStringhe As New FunzioniComuni.FormattaStringhe
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
    Private ReadOnly FunzioniWeb As New FunzioniComuni.GestioneWeb
    Private ReadOnly GestioneBackup As New Configurazioni.Backup
    ''' <summary>
    ''' The buttons, label and text box are only created here. Utilita_Load sets their captions and
    ''' adds them to the form, and ConfiguraOggetti later sets their size and position.
    ''' </summary>
    Private ReadOnly btnBackup As New Configurazioni.MyButton(1)
    Private ReadOnly btnRestore As New Configurazioni.MyButton(1)
    Private ReadOnly btnInvioArchivio As New Configurazioni.MyButton(1)
    Private ReadOnly btnImport As New Configurazioni.MyButton(1)
    Private ReadOnly btnImportFoto As New Configurazioni.MyButton(1)
    Private ReadOnly btnImportFromXML As New Configurazioni.MyButton(1)
    Private ReadOnly btnXlsToXml As New Configurazioni.MyButton(1)
    Private ReadOnly btnAnnulla As New Configurazioni.MyButton(1)
    Private ReadOnly lblAdminPassword As New Configurazioni.MyLabel(1)
    Private ReadOnly txtAdminPassword As New Configurazioni.MyTextBox(1)
    Private ReadOnly btnAdminCheck As New Configurazioni.MyButton(1)
    Private ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    Private ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton

#End Region

    ''' <summary>
    ''' The whole form is built in code. Load wires the click handlers, sets captions from localized
    ''' description indexes, adds every control and only then calls ConfiguraOggetti. The form stays
    ''' hidden during this work and becomes visible at the end, so half-built controls are never
    ''' drawn.
    ''' </summary>
    Private Sub Utilita_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Load
        AddHandler btnBackup.Click, AddressOf btnBackup_Click
        AddHandler btnRestore.Click, AddressOf btnRestore_Click
        AddHandler btnInvioArchivio.Click, AddressOf btnInvioArchivio_Click
        AddHandler btnImport.Click, AddressOf btnImport_Click
        AddHandler btnImportFoto.Click, AddressOf btnImportFoto_Click
        AddHandler btnImportFromXML.Click, AddressOf btnImportFromXML_Click
        AddHandler btnXlsToXml.Click, AddressOf btnXlsToXml_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        Me.Visible = False
        With ConfigurazioniSoftware
            .DefinizioneObjStd(Me, "")
            Me.Text = .DescrizioniInLingua(42)
        End With

        With tlbBtnHelp
            ' The help tooltip is the localized Help text followed by the name of the configured
            ' help key in parentheses.
            .ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
            .Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        End With

        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Me.Controls.Add(tlbStandard)

        ' GestioneBackup needs the configuration before btnBackup_Click or btnRestore_Click call
        ' OpenDb on it.
        GestioneBackup.ConfigurazioniSoftware = ConfigurazioniSoftware

        With btnBackup
            ' IndiceDescrizione takes the caption from the localized description table instead of
            ' a literal text.
            .IndiceDescrizione = 43
        End With
        Me.Controls.Add(btnBackup)
        With btnRestore
            .IndiceDescrizione = 81
        End With
        Me.Controls.Add(btnRestore)
        With btnInvioArchivio
            .IndiceDescrizione = 754
        End With
        Me.Controls.Add(btnInvioArchivio)

        ' The admin password row uses literal text that is not localized.
        lblAdminPassword.Text = "Password Admin"
        Me.Controls.Add(lblAdminPassword)

        With txtAdminPassword
            .Width = 200
            .PasswordChar = "*"c
        End With
        Me.Controls.Add(txtAdminPassword)

        btnAdminCheck.Text = "Check"
        Me.Controls.Add(btnAdminCheck)

        With btnImport
            .IndiceDescrizione = 749
            ' Visibility is set once, at load. The current user's mail is upper-cased and compared
            ' with a fixed list of addresses, and each import button has its own list. Hidden
            ' buttons are still added to Controls and still take their slot in the layout.
            If (ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "INFO@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "SUPPORT@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "UTENTE1@CLIENTE1.EXAMPLE") Then
                .Visible = True
            Else
                .Visible = False
            End If
        End With
        Me.Controls.Add(btnImport)
        With btnImportFoto
            .IndiceDescrizione = 804
            If (ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "INFO@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "SUPPORT@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "UTENTE2@CLIENTE2.EXAMPLE") Then
                .Visible = True
            Else
                .Visible = False
            End If
        End With
        Me.Controls.Add(btnImportFoto)
        With btnImportFromXML
            .IndiceDescrizione = 763
            If (ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "INFO@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "SUPPORT@SOFTWAREHOUSE.EXAMPLE" OrElse
                ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "UTENTE3@CLIENTE3.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "UTENTE4@CLIENTE4.EXAMPLE") Then
                .Visible = True
            Else
                .Visible = False
            End If
        End With
        Me.Controls.Add(btnImportFromXML)
        With btnXlsToXml
            ' Unlike the other buttons, this caption is a literal Italian string and not a
            ' description index.
            .Text = "Conversione XLS to XML"
            If (ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "INFO@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "SUPPORT@SOFTWAREHOUSE.EXAMPLE" OrElse ConfigurazioniSoftware.CurrentUser.Mail.ToUpper = "UTENTE4@CLIENTE4.EXAMPLE") Then
                .Visible = True
            Else
                .Visible = False
            End If
        End With
        Me.Controls.Add(btnXlsToXml)
        With btnAnnulla
            .IndiceDescrizione = 9
        End With
        Me.Controls.Add(btnAnnulla)

        ' Layout has to run after every control has been added, because ConfiguraOggetti reads
        ' their default sizes and applies the standard configuration to the controls already on
        ' the form.
        ConfiguraOggetti()
        Me.Visible = True
    End Sub

    Private Sub Utilita_KeyPress(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyPressEventArgs) Handles Me.KeyPress
        ' Pressing Enter sends a Tab, so Enter moves focus to the next control instead of being
        ' typed.
        If e.KeyChar = ControlChars.Cr Then
            SendKeys.Send(ControlChars.Tab)
        End If
    End Sub

    Private Sub Utilita_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        ' The configured help key takes the same path as the toolbar help button.
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then FunzioniToolbar("HELP")
    End Sub

    Private Sub Utilita_FormClosing(ByVal sender As Object, ByVal e As System.Windows.Forms.FormClosingEventArgs) Handles Me.FormClosing
        ' Disposing on close raises Utilita_Disposed, which releases the background image.
        Me.Dispose()
    End Sub

    Private Sub Utilita_Disposed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Disposed
        ' An image loaded with Image.FromFile keeps its file locked until it is disposed.
        If Me.BackgroundImage IsNot Nothing Then Me.BackgroundImage.Dispose()
    End Sub

    ''' <summary>
    ''' ConfiguraOggetti gives all buttons one common width and stacks them in a single column from
    ''' a scaled top-left corner. The admin password row sits between the archive button and the
    ''' import buttons. It then sizes the form around the column and centres it. Every pixel
    ''' constant is multiplied by the screen factors, so spacing scales with the resolution.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Dim Lunghezza As Integer

        ' The standard configuration comes first, so the doubling and sizing below start from the
        ' sizes it sets.
        ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        With btnInvioArchivio
            ' The archive button is doubled before the maximum below, so its doubled width
            ' competes with the text-based estimates.
            .Width = .Width * 2
        End With

        ' Each caption's width is estimated at 8 pixels per character times the width factor. For
        ' example, a 10-character caption with factor 1.0 gives 80. The widest of backup, restore
        ' and the doubled archive button wins, and every button then gets that width plus 10
        ' scaled pixels, so 80 becomes 90.
        Lunghezza = CType(btnBackup.Text.Length * 8 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        Lunghezza = Math.Max(Lunghezza, CType(btnRestore.Text.Length * 8 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer))
        Lunghezza = Math.Max(Lunghezza, btnInvioArchivio.Width)

        btnBackup.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnBackup.Height = btnAnnulla.Height
        btnRestore.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnRestore.Height = btnAnnulla.Height
        btnImport.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnImport.Height = btnAnnulla.Height
        btnImportFoto.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnImportFoto.Height = btnAnnulla.Height
        btnImportFromXML.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnImportFromXML.Height = btnAnnulla.Height
        btnInvioArchivio.Width = CType(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnInvioArchivio.Height = btnAnnulla.Height
        btnXlsToXml.Width = CInt(Lunghezza + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        btnXlsToXml.Height = btnAnnulla.Height

        ' Each control's Top is the previous control's Top plus its Height plus a 10-pixel scaled
        ' gap. The order of these lines is therefore the visual order, and moving one item means
        ' changing the reference used by the next one.
        btnBackup.Top = CType(50 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnBackup.Left = CType(200 * MyGlobalScreen_Width_FattoreMoltiplicativo, Integer)
        btnRestore.Top = CType(btnBackup.Top + btnBackup.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnRestore.Left = btnBackup.Left
        btnInvioArchivio.Top = CType(btnRestore.Top + btnRestore.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnInvioArchivio.Left = btnBackup.Left

        lblAdminPassword.Top = CInt(btnInvioArchivio.Top + btnInvioArchivio.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo)
        lblAdminPassword.Left = btnBackup.Left
        ' The text box and the check button are centred vertically on the label's row by half the
        ' height difference. For example, a label 20 high and a text box 26 high give an offset of
        ' -3.
        txtAdminPassword.Top = lblAdminPassword.Top + CInt((lblAdminPassword.Height - txtAdminPassword.Height) / 2)
        txtAdminPassword.Left = lblAdminPassword.Left + lblAdminPassword.Width + CInt(5 * MyGlobalScreen_Width_FattoreMoltiplicativo)
        btnAdminCheck.Top = lblAdminPassword.Top + CInt((lblAdminPassword.Height - btnAdminCheck.Height) / 2)
        btnAdminCheck.Left = txtAdminPassword.Left + txtAdminPassword.Width + CInt(5 * MyGlobalScreen_Width_FattoreMoltiplicativo)

        ' The import block starts below the password row and is measured from the text box.
        btnImport.Top = CType(txtAdminPassword.Top + txtAdminPassword.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnImport.Left = btnBackup.Left
        btnImportFoto.Top = CType(btnImport.Top + btnImport.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnImportFoto.Left = btnBackup.Left
        btnImportFromXML.Top = CType(btnImportFoto.Top + btnImportFoto.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        btnImportFromXML.Left = btnBackup.Left
        btnXlsToXml.Top = CInt(btnImportFromXML.Top + btnImportFromXML.Height + 10 * MyGlobalScreen_Height_FattoreMoltiplicativo)
        btnXlsToXml.Left = btnBackup.Left

        ' The left margin is used on both sides, so the column is centred horizontally. For
        ' example, a left of 200 and a width of 90 give a form width of 490. Annulla is centred in
        ' that width, 15 scaled pixels under the last button, with 45 scaled pixels below it to
        ' the form's bottom edge.
        Me.Width = btnBackup.Left + btnBackup.Width + btnBackup.Left
        btnAnnulla.Left = CType((Me.Width - btnAnnulla.Width) / 2, Integer)
        btnAnnulla.Top = CType(btnXlsToXml.Top + btnXlsToXml.Height + 15 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)
        Me.Height = CType(btnAnnulla.Top + btnAnnulla.Height + 45 * MyGlobalScreen_Height_FattoreMoltiplicativo, Integer)

        ' The background image is loaded only when a path is configured and the file exists, so an
        ' empty or missing path keeps the default background.
        If (ConfigurazioniSoftware.CurrentOptions.FileSfondo.Length > 0 AndAlso FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.CurrentOptions.FileSfondo)) Then
            Me.BackgroundImage = Image.FromFile(ConfigurazioniSoftware.CurrentOptions.FileSfondo)
        End If

        ' The toolbar tooltip is right-aligned to the final form width, so it must come after the
        ' width is computed.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        ' Centring comes last because it depends on the final width and height.
        Me.CenterToActiveScreen()
    End Sub

    Private Sub btnAnnulla_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Me.Close()
    End Sub

#Region "ToolBar"

    Private Sub tlbBtnHelp_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        FunzioniToolbar("HELP")
    End Sub

    ''' <summary>
    ''' This dispatcher serves both the toolbar click and the help key. Only "HELP" is handled, and
    ''' any other code does nothing. The Italian topic is chosen only when the user language is
    ''' exactly "ITALIANO".
    ''' </summary>
    Private Sub FunzioniToolbar(ByVal CodiceFunzione As String)
        Select Case CodiceFunzione
            Case "HELP"
                If (ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO") Then
                    ConfigurazioniSoftware.Help_Avvia("Utilita")
                Else
                    ConfigurazioniSoftware.Help_Avvia("Utility")
                End If
        End Select
    End Sub

#End Region

    ''' <summary>
    ''' Backup and restore open the same dialog and differ only in TipoOperazione. OpenDb runs
    ''' before the dataset and table are read from GestioneBackup and handed to the dialog.
    ''' </summary>
    Private Sub btnBackup_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim FrmBk As New Backup

        GestioneBackup.OpenDb()
        FrmBk.ConfigurazioniSoftware = ConfigurazioniSoftware
        FrmBk.TipoOperazione = "BACKUP"
        FrmBk.dsCopie = GestioneBackup.dsCopie
        FrmBk.dtCopie = GestioneBackup.dtCopie
        FrmBk.ShowDialog()
    End Sub

    Private Sub btnRestore_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim FrmBk As New Backup

        ' The steps are the same as for backup, with the operation set to "RESTORE".
        GestioneBackup.OpenDb()
        FrmBk.ConfigurazioniSoftware = ConfigurazioniSoftware
        FrmBk.TipoOperazione = "RESTORE"
        FrmBk.dsCopie = GestioneBackup.dsCopie
        FrmBk.dtCopie = GestioneBackup.dtCopie
        FrmBk.ShowDialog()
    End Sub

    ''' <summary>
    ''' A new import dialog is created on each click, given the shared configuration, shown modally
    ''' and disposed once it closes.
    ''' </summary>
    Private Sub btnImport_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim frm As New UnioneArchivi.Import
        frm.ConfigurazioniSoftware = ConfigurazioniSoftware
        frm.ShowDialog()
        frm.Dispose()
    End Sub

    Private Sub btnImportFoto_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim frm As New UnioneArchivi.ImportFoto
        frm.ConfigurazioniSoftware = ConfigurazioniSoftware
        frm.ShowDialog()
        frm.Dispose()
    End Sub

    Private Sub btnImportFromXML_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim frm As New UnioneArchivi.ImportFromXML
        frm.ConfigurazioniSoftware = ConfigurazioniSoftware
        frm.ShowDialog()
        frm.Dispose()
    End Sub

    ''' <summary>
    ''' Each Excel file in a chosen folder is converted into an XML file with the same base name,
    ''' written to that folder with its schema.
    ''' </summary>
    Private Sub btnXlsToXml_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sPercorsoFiles As String = String.Empty
        Dim sNomeFile, sEstensione As String
        Dim SfogliaID As New FolderBrowserDialog

        SfogliaID.Description = "Seleziona la cartella contenente i files Excel"
        ' The folder browser opens at the root of the drive that holds the database folder.
        SfogliaID.SelectedPath = System.IO.Directory.GetDirectoryRoot(ConfigurazioniSoftware.PercorsoFilesDB)
        If (SfogliaID.ShowDialog = Windows.Forms.DialogResult.OK) Then sPercorsoFiles = SfogliaID.SelectedPath & Path.DirectorySeparatorChar
        SfogliaID = Nothing
        ' Cancelling the browser leaves sPercorsoFiles empty and ends the method. On OK a
        ' separator is appended, so file names can be concatenated directly.
        If sPercorsoFiles.Length = 0 Then Exit Sub

        ' Only top-level files are scanned, and the extension is lower-cased, so ".XLSX" also
        ' matches. ".xlsx" files use the ACE provider with Excel 12.0, and ".xls" files use Jet
        ' with Excel 8.0.
        For Each filename As String In Directory.GetFiles(sPercorsoFiles)
            sNomeFile = System.IO.Path.GetFileNameWithoutExtension(filename)
            sEstensione = System.IO.Path.GetExtension(filename).ToLower
            If (sEstensione = ".xls" OrElse sEstensione = ".xlsx") Then
                Dim ConnessioneExcel As OleDbExcel.OleDbConnection
                If (sEstensione = ".xlsx") Then
                    ConnessioneExcel = New OleDbExcel.OleDbConnection("Provider=Microsoft.ACE.OLEDB.12.0;Data Source='" & sPercorsoFiles & sNomeFile & sEstensione & "'; Extended Properties=Excel 12.0;")
                Else
                    ConnessioneExcel = New OleDbExcel.OleDbConnection("Provider=Microsoft.Jet.OLEDB.4.0;Data Source='" & sPercorsoFiles & sNomeFile & sEstensione & "'; Extended Properties=Excel 8.0;")
                End If
                Try
                    ' Only the sheet named Foglio1 is read. A file without it throws, the error is
                    ' shown in a message box and the loop moves on to the next file.
                    Dim FillDataAdapter As New OleDbExcel.OleDbDataAdapter("select * from [Foglio1$]", ConnessioneExcel)
                    ' The default table name "Table" is mapped to "ImportTable", so that name
                    ' appears in the written XML.
                    FillDataAdapter.TableMappings.Add("Table", "ImportTable")
                    Dim dataExcel As New DataSet
                    FillDataAdapter.Fill(dataExcel)
                    ConnessioneExcel.Close()
                    ' WriteXml creates the target file or overwrites an existing one with the same
                    ' name.
                    dataExcel.WriteXml(sPercorsoFiles & sNomeFile & ".xml", XmlWriteMode.WriteSchema)
                Catch ex As Exception
                    MsgBox(ex.ToString)
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' After the user confirms, the XML files in the database folder are uploaded by FTP. The steps
    ''' are: consent, an availability check, hiding the form, choosing a name, opening FTP, showing
    ''' a waiting form on its own thread, uploading, closing the connection, waiting for that
    ''' thread, and reporting the result. Once hidden, the form is always closed, even if ApriFtp
    ''' fails.
    ''' </summary>
    Private Sub btnInvioArchivio_Click(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Dim sName, sCodiceCliente As String

        ' The default button is Button2 (No), so pressing Enter cancels, and answering No ends the
        ' method before anything is sent.
        If (MessageBox.Show("Procedendo con l’operazione, verranno inviati, al supporto tecnico di ExampleSoft, gli archivi per essere testati. ExampleSoft si impegna a trattare gli archivi secondo le Normative vigenti e a NON conservare gli stessi una volta ritenute risolte le problematiche tecniche oggetto della segnalazione." & NewLine _
                             & "In nessun caso ExampleSoft, i suoi collaboratori e Rivenditori potranno essere ritenuti responsabili per danni di qualsiasi tipo (inclusi danni al sistema, perdita di dati, accessi, benefici o altri vantaggi economici) sorti, o connessi in qualsiasi modo, con questo servizio." & NewLine _
                             & NewLine _
                             & "Se ha qualche dubbio sull'identità, abilità tecnica o altro aspetto riguardante la nostra Società, non proceda con l’operazione!" & NewLine _
                             & NewLine _
                             & "Vuole quindi procedere con l'operazione?", ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = Windows.Forms.DialogResult.No) Then Exit Sub

        ' Availability is checked before the form is hidden, so an offline user stays on the form.
        If Not (FunzioniWeb.WebSiteIsAvailable) Then
            With ConfigurazioniSoftware
                MessageBox.Show(.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione), .DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End With
            Exit Sub
        End If

        Me.Visible = False
        ' With user data, the remote name comes from the user's mail through Mail_to_String.
        ' Otherwise the fixed name "trialuser" is used.
        If (ConfigurazioniSoftware.CurrentUser.HasData) Then
            sName = FunzioniStringhe.Mail_to_String(ConfigurazioniSoftware.CurrentUser.Mail)
            sCodiceCliente = ConfigurazioniSoftware.CurrentOptions.ClientID
        Else
            sName = "trialuser"
            sCodiceCliente = "trialuser"
        End If
        ' The FTP credentials are read from the application settings, and the port is passed
        ' explicitly.
        If FunzioniWeb.ApriFtp("ftp.assistenza.example", System.Configuration.ConfigurationManager.AppSettings("FtpAssistenzaUtente"), System.Configuration.ConfigurationManager.AppSettings("FtpAssistenzaPassword"), 21217) Then
            Dim frmWaiting As New Waiting
            frmWaiting.ConfigurazioniSoftware = ConfigurazioniSoftware
            ' WaitingStart runs on its own thread while the upload blocks this one. Its progress
            ' value of 60 and its localized message are queued before the thread starts.
            Dim tAttesa As New System.Threading.Thread(AddressOf frmWaiting.WaitingStart)
            frmWaiting.LastExecutionProgress.Add(60)
            frmWaiting.OperationsInProgress.Add(ConfigurazioniSoftware.DescrizioniInLingua(806))
            tAttesa.Start()

            Dim Directory_Output As Boolean
            ' The remote folder is ArchiviPath followed by the path that FindFreePath returns for
            ' sName, and only files matching "*.xml" are uploaded.
            Directory_Output = FunzioniWeb.Directory.Upload(ConfigurazioniSoftware.PercorsoFilesDB, ConfigurazioniSoftware.Constants.Site.ArchiviPath & "/" & "" & FunzioniWeb.Directory.FindFreePath(ConfigurazioniSoftware.Constants.Site.ArchiviPath, sName), "*.xml", True)
            ' The connection is closed before the result is shown, whatever the upload returned.
            FunzioniWeb.Close()

            ' NextStep advances the waiting form. The loop then polls every 30 ms until its thread
            ' has ended, so the result message appears only after the waiting form is gone.
            frmWaiting.NextStep()
            Do
                Threading.Thread.Sleep(30)
            Loop While tAttesa.IsAlive

            If (Directory_Output) Then
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(175), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
            Else
                MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(176), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
            End If
        End If
        ' The form also closes when ApriFtp returns False, and no message is shown in that case.
        Me.Close()
    End Sub

End Class
