' Builds and runs a registration window where the user enters personal or company details, address
' and e-mail, asks for an activation, and then enters a registration key. The Load handler creates
' every control from code, seeds each field from ConfigurazioniSoftware.CurrentUser, and places it
' by row and column. ConfiguraOggetti then applies the standard configuration and sets the
' remaining pixel positions and sizes. The send button checks and saves the user data, then opens
' the request page in the browser or writes it into a local file. The register button checks the
' typed key against the licence object held in GestioneLicenza and saves it on success.
Option Explicit On
Imports System.IO
Imports Configurazioni.MyObjDefinition
Imports FunzioniComuni

Partial Public Class Registrazione
    Inherits Configurazioni.MyForm

    Public Sub New()
        InitializeComponent()
    End Sub

#Region "DICHIARAZIONE OBJ"
    ''' <summary>
    ''' Backing field for GestioneLicenza. A default licence object exists from construction, so the
    ''' send and register handlers have one even when no caller assigns the property.
    ''' </summary>
    Dim _GestioneLicenza As New Configurazioni.Licenza
    ''' <summary>
    ''' Lets the caller supply the licence object before the form is shown. The same instance is
    ''' passed to GetSoftwareRequestsPage and used by TestaLicenza when the key is checked.
    ''' </summary>
    Public Property GestioneLicenza() As Configurazioni.Licenza
        Get
            Return _GestioneLicenza
        End Get
        Set(value As Configurazioni.Licenza)
            _GestioneLicenza = value
        End Set
    End Property
    ''' <summary>
    ''' Used only by btnInvia_Click, to decide whether to open the request page online or fall back
    ''' to a request file.
    ''' </summary>
    ReadOnly FunzioniWeb As New GestioneWeb
    ''' <summary>
    ''' Holds the surname, name and tax-code fields. Its text boxes are validated in their own loop
    ''' in btnInvia_Click, because a loop over Me.Controls does not reach them.
    ''' </summary>
    ReadOnly panelPersonaFisica As New Configurazioni.MyPanel
    ''' <summary>
    ''' Holds the company name, VAT number, company tax code and recipient-code fields. Like the
    ''' personal panel, its text boxes are validated separately.
    ''' </summary>
    ReadOnly panelPersonaGiuridica As New Configurazioni.MyPanel

    ReadOnly lblCognome As New Configurazioni.MyLabel(1)
    ReadOnly lblNome As New Configurazioni.MyLabel(1)
    ReadOnly lblCodiceFiscale As New Configurazioni.MyLabel(1)
    ReadOnly lblRagioneSociale As New Configurazioni.MyLabel(1)
    ReadOnly lblPartitaIva As New Configurazioni.MyLabel(1)
    ReadOnly lblCodiceFiscaleAzienda As New Configurazioni.MyLabel(1)
    ReadOnly lblIndirizzo As New Configurazioni.MyLabel(1)
    ReadOnly lblCap As New Configurazioni.MyLabel(1)
    ReadOnly lblCitta As New Configurazioni.MyLabel(1)
    ReadOnly lblProvincia As New Configurazioni.MyLabel(1)
    ReadOnly lblNazione As New Configurazioni.MyLabel(1)
    ReadOnly lblTerritorio As New Configurazioni.MyLabel(1)
    ReadOnly txtCognome As New Configurazioni.MyTextBox(1)
    ReadOnly txtNome As New Configurazioni.MyTextBox(1)
    ReadOnly txtCodiceFiscale As New Configurazioni.MyTextBox(1)
    ReadOnly txtRagioneSociale As New Configurazioni.MyTextBox(1)
    ReadOnly txtPartitaIva As New Configurazioni.MyTextBox(1)
    ReadOnly txtCodiceFiscaleAzienda As New Configurazioni.MyTextBox(1)
    ReadOnly txtIndirizzo As New Configurazioni.MyTextBox(1)
    ReadOnly txtCap As New Configurazioni.MyTextBox(1)
    ReadOnly txtCitta As New Configurazioni.MyTextBox(1)
    ReadOnly txtProvincia As New Configurazioni.MyTextBox(1)
    ReadOnly txtNazione As New Configurazioni.MyTextBox(1)
    ReadOnly lblCodiceDestinatario As New Configurazioni.MyLabel(1)
    ReadOnly txtCodiceDestinatario As New Configurazioni.MyTextBox(1)

    ReadOnly lblMail As New Configurazioni.MyLabel(1)
    ReadOnly lblRegistrazione As New Configurazioni.MyLabel(1)
    ReadOnly txtMail As New Configurazioni.MyTextBox(1)
    ReadOnly txtRegistrazione As New Configurazioni.MyTextBox(1)

    ReadOnly lblSito As New Configurazioni.MyLabel(1)
    ''' <summary>
    ''' Link labels carry their target in Links(0).LinkData, which is set in the Load handler.
    ''' </summary>
    ReadOnly txtSito As New Configurazioni.MyLinkLabel
    ReadOnly txtSupport As New Configurazioni.MyLinkLabel

    ReadOnly btnInvia As New Configurazioni.MyButton(1)
    ReadOnly btnRegistra As New Configurazioni.MyButton(1)
    ReadOnly btnAnnulla As New Configurazioni.MyButton(1)
    ReadOnly tlbStandard As New Configurazioni.MyBubbleBar
    ReadOnly tlbBtnHelp As New Configurazioni.MyBubbleBarButton
#End Region

#Region "EVENTI"
    ''' <summary>
    ''' Builds the whole form in code. Labels take a description index, and each box sits one column
    ''' to the right of its label and is prefilled from CurrentUser. Rows are chained by adding 1 to
    ''' the row above, so inserting a row means shifting every later PosizioneRiga reference.
    ''' ConfiguraOggetti must run last, because it reads the sizes and positions produced here.
    ''' </summary>
    Private Sub Registrazione_Load(sender As Object, e As EventArgs) Handles MyBase.Load

        ' Handlers are attached by hand because these buttons are created with New, not declared
        ' WithEvents.
        AddHandler btnInvia.Click, AddressOf btnInvia_Click
        AddHandler btnRegistra.Click, AddressOf btnRegistra_Click
        AddHandler btnAnnulla.Click, AddressOf btnAnnulla_Click

        ' The form stays hidden while controls are added and positioned, and is shown again only
        ' after ConfiguraOggetti has finished the layout.
        Me.Visible = False
        ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

        ' The title is description 66 followed, in parentheses, by the Versione description and the
        ' application version.
        Me.Text = ConfigurazioniSoftware.DescrizioniInLingua(66) & " (" & ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Versione) & " " & ConfigurazioniSoftware.Constants.Application.Versione & ")"

        '-------------MENU---------------------
        tlbBtnHelp.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Help) & " (" & ConfigurazioniSoftware.Constants.Key.Help.ToString & ")"
        tlbBtnHelp.Image = ConfigurazioniSoftware.ToolbarImageList("HELP")
        tlbStandard.MenuBarTab.Items.Add(tlbBtnHelp)
        AddHandler tlbBtnHelp.Click, AddressOf tlbBtnHelp_Click
        Me.Controls.Add(tlbStandard)

        panelPersonaFisica.PosizioneRiga = 1
        Me.Controls.Add(panelPersonaFisica)

        lblCognome.IndiceDescrizione = 35
        lblCognome.PosizioneRiga = 1
        lblCognome.PosizioneColonna = 1
        panelPersonaFisica.Controls.Add(lblCognome)

        txtCognome.PosizioneRiga = lblCognome.PosizioneRiga
        txtCognome.PosizioneColonna = lblCognome.PosizioneColonna + 1
        txtCognome.Text = ConfigurazioniSoftware.CurrentUser.Cognome
        txtCognome.Definisci_MaxLenght(100)
        panelPersonaFisica.Controls.Add(txtCognome)

        lblNome.IndiceDescrizione = 36
        lblNome.PosizioneRiga = lblCognome.PosizioneRiga + 1
        lblNome.PosizioneColonna = lblCognome.PosizioneColonna
        panelPersonaFisica.Controls.Add(lblNome)

        txtNome.PosizioneRiga = lblNome.PosizioneRiga
        txtNome.PosizioneColonna = txtCognome.PosizioneColonna
        txtNome.Text = ConfigurazioniSoftware.CurrentUser.Nome
        txtNome.Definisci_MaxLenght(100)
        panelPersonaFisica.Controls.Add(txtNome)

        lblCodiceFiscale.IndiceDescrizione = 40
        lblCodiceFiscale.PosizioneRiga = lblNome.PosizioneRiga + 1
        lblCodiceFiscale.PosizioneColonna = lblCognome.PosizioneColonna
        panelPersonaFisica.Controls.Add(lblCodiceFiscale)

        txtCodiceFiscale.PosizioneRiga = lblCodiceFiscale.PosizioneRiga
        txtCodiceFiscale.PosizioneColonna = txtCognome.PosizioneColonna
        txtCodiceFiscale.Text = ConfigurazioniSoftware.CurrentUser.CodiceFiscale
        txtCodiceFiscale.Definisci_MaxLenght(50)
        panelPersonaFisica.Controls.Add(txtCodiceFiscale)

        ' The company panel sits on the row after the personal panel. Rows of controls inside each
        ' panel restart at 1 because they are relative to the panel.
        panelPersonaGiuridica.PosizioneRiga = panelPersonaFisica.PosizioneRiga + 1
        Me.Controls.Add(panelPersonaGiuridica)

        lblRagioneSociale.IndiceDescrizione = 93
        lblRagioneSociale.PosizioneRiga = 1
        lblRagioneSociale.PosizioneColonna = 1
        panelPersonaGiuridica.Controls.Add(lblRagioneSociale)

        txtRagioneSociale.PosizioneRiga = lblRagioneSociale.PosizioneRiga
        txtRagioneSociale.PosizioneColonna = lblRagioneSociale.PosizioneColonna + 1
        txtRagioneSociale.Text = ConfigurazioniSoftware.CurrentUser.RagioneSociale
        txtRagioneSociale.Definisci_MaxLenght(100)
        panelPersonaGiuridica.Controls.Add(txtRagioneSociale)

        lblPartitaIva.IndiceDescrizione = 94
        lblPartitaIva.PosizioneRiga = lblRagioneSociale.PosizioneRiga + 1
        lblPartitaIva.PosizioneColonna = lblRagioneSociale.PosizioneColonna
        panelPersonaGiuridica.Controls.Add(lblPartitaIva)

        txtPartitaIva.PosizioneRiga = lblPartitaIva.PosizioneRiga
        txtPartitaIva.PosizioneColonna = txtRagioneSociale.PosizioneColonna
        txtPartitaIva.Text = ConfigurazioniSoftware.CurrentUser.PartitaIva
        txtPartitaIva.Definisci_MaxLenght(30)
        panelPersonaGiuridica.Controls.Add(txtPartitaIva)

        ' The company tax code, the recipient code and their labels share the VAT row but get no
        ' column. ConfiguraOggetti places them horizontally after txtPartitaIva.
        lblCodiceFiscaleAzienda.IndiceDescrizione = 40
        lblCodiceFiscaleAzienda.PosizioneRiga = lblPartitaIva.PosizioneRiga
        panelPersonaGiuridica.Controls.Add(lblCodiceFiscaleAzienda)

        txtCodiceFiscaleAzienda.PosizioneRiga = lblPartitaIva.PosizioneRiga
        txtCodiceFiscaleAzienda.Text = ConfigurazioniSoftware.CurrentUser.CodiceFiscaleAzienda
        txtCodiceFiscaleAzienda.Definisci_MaxLenght(30)
        panelPersonaGiuridica.Controls.Add(txtCodiceFiscaleAzienda)

        lblCodiceDestinatario.IndiceDescrizione = 819
        lblCodiceDestinatario.PosizioneRiga = lblPartitaIva.PosizioneRiga
        panelPersonaGiuridica.Controls.Add(lblCodiceDestinatario)

        txtCodiceDestinatario.PosizioneRiga = lblPartitaIva.PosizioneRiga
        txtCodiceDestinatario.Text = ConfigurazioniSoftware.CurrentUser.CodiceDestinatario
        txtCodiceDestinatario.Definisci_MaxLenght(20)
        panelPersonaGiuridica.Controls.Add(txtCodiceDestinatario)

        ' Address, postcode, city, province, nation and mail go directly on the form. They start
        ' on the row after the VAT row and use fixed columns 1 and 2.
        lblIndirizzo.IndiceDescrizione = 95
        lblIndirizzo.PosizioneRiga = lblPartitaIva.PosizioneRiga + 1
        lblIndirizzo.PosizioneColonna = 1
        Me.Controls.Add(lblIndirizzo)

        txtIndirizzo.PosizioneRiga = lblIndirizzo.PosizioneRiga
        txtIndirizzo.PosizioneColonna = 2
        txtIndirizzo.Text = ConfigurazioniSoftware.CurrentUser.Indirizzo
        txtIndirizzo.Definisci_MaxLenght(100)
        ' A nonzero IndiceMsg marks a box as required. btnInvia_Click shows the description with
        ' this index when the box is empty.
        txtIndirizzo.IndiceMsg = 181
        Me.Controls.Add(txtIndirizzo)

        lblCap.IndiceDescrizione = 96
        lblCap.PosizioneRiga = lblIndirizzo.PosizioneRiga + 1
        lblCap.PosizioneColonna = lblIndirizzo.PosizioneColonna
        Me.Controls.Add(lblCap)

        txtCap.PosizioneRiga = lblCap.PosizioneRiga
        txtCap.PosizioneColonna = txtIndirizzo.PosizioneColonna
        txtCap.Text = ConfigurazioniSoftware.CurrentUser.CAP
        txtCap.Definisci_MaxLenght(8)
        txtCap.IndiceMsg = 182
        Me.Controls.Add(txtCap)

        ' City and province share the postcode row without a column. ConfiguraOggetti places them
        ' to the right of txtCap.
        lblCitta.IndiceDescrizione = 97
        lblCitta.PosizioneRiga = lblCap.PosizioneRiga
        Me.Controls.Add(lblCitta)

        txtCitta.PosizioneRiga = lblCitta.PosizioneRiga
        txtCitta.Text = ConfigurazioniSoftware.CurrentUser.Citta
        txtCitta.Definisci_MaxLenght(65)
        txtCitta.IndiceMsg = 183
        Me.Controls.Add(txtCitta)

        lblProvincia.IndiceDescrizione = 98
        lblProvincia.PosizioneRiga = lblCap.PosizioneRiga
        Me.Controls.Add(lblProvincia)

        txtProvincia.PosizioneRiga = lblProvincia.PosizioneRiga
        txtProvincia.Text = ConfigurazioniSoftware.CurrentUser.Provincia
        txtProvincia.Definisci_MaxLenght(5)
        Me.Controls.Add(txtProvincia)

        lblNazione.IndiceDescrizione = 99
        lblNazione.PosizioneRiga = lblCap.PosizioneRiga + 1
        lblNazione.PosizioneColonna = lblIndirizzo.PosizioneColonna
        Me.Controls.Add(lblNazione)

        txtNazione.PosizioneRiga = lblNazione.PosizioneRiga
        txtNazione.PosizioneColonna = txtIndirizzo.PosizioneColonna
        txtNazione.IndiceMsg = 137
        txtNazione.Text = ConfigurazioniSoftware.CurrentUser.Nazione
        txtNazione.Definisci_MaxLenght(50)
        Me.Controls.Add(txtNazione)


        lblMail.IndiceDescrizione = 67
        lblMail.PosizioneRiga = lblNazione.PosizioneRiga + 1
        lblMail.PosizioneColonna = lblIndirizzo.PosizioneColonna
        Me.Controls.Add(lblMail)

        txtMail.PosizioneRiga = lblMail.PosizioneRiga
        txtMail.PosizioneColonna = txtIndirizzo.PosizioneColonna
        txtMail.IndiceMsg = 116
        txtMail.Text = ConfigurazioniSoftware.CurrentUser.Mail
        txtMail.Definisci_MaxLenght(50)
        Me.Controls.Add(txtMail)


        lblRegistrazione.IndiceDescrizione = 69
        lblRegistrazione.PosizioneRiga = lblMail.PosizioneRiga + 1
        lblRegistrazione.PosizioneColonna = lblMail.PosizioneColonna
        Me.Controls.Add(lblRegistrazione)

        txtRegistrazione.PosizioneRiga = lblRegistrazione.PosizioneRiga
        txtRegistrazione.PosizioneColonna = txtMail.PosizioneColonna
        ' Typed keys are forced to upper case and capped at 10 characters, so the value given to
        ' TestaLicenza is always upper-case text.
        txtRegistrazione.CharacterCasing = CharacterCasing.Upper
        txtRegistrazione.Text = ConfigurazioniSoftware.CurrentUser.License.RegistrationKey
        txtRegistrazione.Definisci_MaxLenght(10)
        Me.Controls.Add(txtRegistrazione)

        ' The font size scales with the screen-height factor, so at a factor of 1.5 the 14-point
        ' base becomes 21 points.
        lblSito.Font = New Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
        lblSito.IndiceDescrizione = 90
        Me.Controls.Add(lblSito)

        '------------------------SITO WEB-----------------------------------

        txtSito.Font = New Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
        txtSito.ForeColor = Color.Blue
        txtSito.Text = "www.vendor.example"
        txtSito.Cursor = Cursors.Hand
        txtSito.MsgConnessione = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione)
        ' Italian-language users get the site address with the Italian path appended; every other
        ' language gets the base address.
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            txtSito.Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl + "/it/"
        Else
            txtSito.Links(0).LinkData = ConfigurazioniSoftware.Constants.Site.WebUrl
        End If
        Me.Controls.Add(txtSito)

        txtSupport.Font = New Font("Trebuchet MS", 14 * MyGlobalScreen_Height_FattoreMoltiplicativo, FontStyle.Regular, GraphicsUnit.Point)
        txtSupport.ForeColor = Color.Blue
        txtSupport.Cursor = Cursors.Hand
        txtSupport.MsgConnessione = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Connessione)
        txtSupport.Text = ConfigurazioniSoftware.DescrizioniInLingua(91)
        Dim tstrWBPage As String = "http://shop.vendor.example/help-request.php?software=" & ConfigurazioniSoftware.Constants.Application.NomeSoftware
        If ConfigurazioniSoftware.CurrentUser.Mail.Length > 0 Then
            tstrWBPage = tstrWBPage & "&email=" & Uri.EscapeDataString(ConfigurazioniSoftware.CurrentUser.Mail)
        End If
        txtSupport.Links(0).LinkData = tstrWBPage
        Me.Controls.Add(txtSupport)

        'BOTTONI-------------------------------------------------------------
        btnAnnulla.IndiceDescrizione = 9
        btnAnnulla.Image = ConfigurazioniSoftware.imlMenu.Images("ESCI")
        btnAnnulla.ImageAlign = ContentAlignment.TopCenter
        btnAnnulla.TextAlign = ContentAlignment.BottomCenter
        btnAnnulla.TextImageRelation = TextImageRelation.Overlay
        Me.Controls.Add(btnAnnulla)

        btnInvia.IndiceDescrizione = 71
        btnInvia.Image = ConfigurazioniSoftware.imlMenu.Images("MAIL")
        btnInvia.ImageAlign = ContentAlignment.TopCenter
        btnInvia.TextAlign = ContentAlignment.BottomCenter
        btnInvia.TextImageRelation = TextImageRelation.Overlay
        Me.Controls.Add(btnInvia)

        btnRegistra.IndiceDescrizione = 70
        btnRegistra.Image = ConfigurazioniSoftware.imlMenu.Images("REGISTRA")
        btnRegistra.ImageAlign = ContentAlignment.TopCenter
        btnRegistra.TextAlign = ContentAlignment.BottomCenter
        btnRegistra.TextImageRelation = TextImageRelation.Overlay
        Me.Controls.Add(btnRegistra)

        ' Runs after every control has been added, so it can read the final widths and positions
        ' of all of them.
        ConfiguraOggetti()
        Me.Visible = True

    End Sub

    ''' <summary>
    ''' Turns Enter into Tab, so pressing Enter moves focus to the next field instead of being
    ''' handled by the focused control.
    ''' </summary>
    Private Sub Registrazione_KeyPress(sender As Object, e As KeyPressEventArgs) Handles MyBase.KeyPress
        If e.KeyChar = Convert.ToChar(Keys.Enter) Then
            SendKeys.Send(vbTab)
        End If
    End Sub

    ''' <summary>
    ''' The help key opens the same help topic as the toolbar button: the Italian topic name for
    ''' Italian users and the English one otherwise.
    ''' </summary>
    Private Sub Registrazione_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown
        If e.KeyCode = ConfigurazioniSoftware.Constants.Key.Help Then
            If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                ConfigurazioniSoftware.Help_Avvia("Registrazione")
            Else
                ConfigurazioniSoftware.Help_Avvia("Registration")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Disposes the form as it closes, so a new instance must be created each time the registration
    ''' window is opened.
    ''' </summary>
    Private Sub Registrazione_FormClosing(sender As Object, e As FormClosingEventArgs) Handles MyBase.FormClosing
        Me.Dispose()
    End Sub

    Private Sub btnAnnulla_Click(sender As Object, e As EventArgs)
        Me.Close()
    End Sub
#End Region

#Region "FUNZIONI"

    ''' <summary>
    ''' Completes the layout in pixels. Most steps use the Left or Width of a control placed just
    ''' before, so reordering them changes the result. Gaps are multiplied by the screen-width or
    ''' screen-height factor.
    ''' </summary>
    Private Sub ConfiguraOggetti()
        Dim tintMaxHeight As Integer
        ' Both branches apply the standard configuration. The nation is prefilled with "Italia"
        ' only when the current user has no data yet and the interface language is Italian.
        If ConfigurazioniSoftware.CurrentUser.HasData Then
            ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
        Else
            ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)
            Select Case ConfigurazioniSoftware.CurrentOptions.LinguaUtente.ToUpper
                Case "ITALIANO"
                    txtNazione.Text = "Italia"
            End Select
        End If
        ' Both panels align their left edge with the address label, so the panel fields line up
        ' with the fields placed directly on the form.
        panelPersonaFisica.Left = lblIndirizzo.Left
        panelPersonaGiuridica.Left = panelPersonaFisica.Left

        ' Chains the VAT row left to right with 10-unit gaps. The recipient-code box then
        ' stretches to the right edge of txtRagioneSociale. For example, company name at Left 100
        ' with Width 400 ends at 500; with the recipient box at Left 420, its width becomes 80.
        lblCodiceFiscaleAzienda.Left = txtPartitaIva.Left + txtPartitaIva.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtCodiceFiscaleAzienda.Left = lblCodiceFiscaleAzienda.Left + lblCodiceFiscaleAzienda.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        lblCodiceDestinatario.Left = txtCodiceFiscaleAzienda.Left + txtCodiceFiscaleAzienda.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtCodiceDestinatario.Left = lblCodiceDestinatario.Left + lblCodiceDestinatario.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtCodiceDestinatario.Width = txtRagioneSociale.Left + txtRagioneSociale.Width - txtCodiceDestinatario.Left


        ' Places city and province after the postcode box with 15-unit gaps, so the province box
        ' ends up as the rightmost field on the form.
        lblCitta.Left = txtCap.Left + txtCap.Width + 15 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtCitta.Left = lblCitta.Left + lblCitta.Width + 15 * MyGlobalScreen_Width_FattoreMoltiplicativo
        lblProvincia.Left = txtCitta.Left + txtCitta.Width + 15 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtProvincia.Left = lblProvincia.Left + lblProvincia.Width + 15 * MyGlobalScreen_Width_FattoreMoltiplicativo

        ' All three buttons share one top edge, 20 units below the registration-key box.
        btnAnnulla.Top = txtRegistrazione.Top + txtRegistrazione.Height + 20 * MyGlobalScreen_Height_FattoreMoltiplicativo
        btnInvia.Top = btnAnnulla.Top
        btnRegistra.Top = btnAnnulla.Top

        ' The buttons are right-aligned to the province box's right edge, running from right to
        ' left. At a factor of 1, with the province ending at 660 and buttons 80 wide, Annulla
        ' starts at 580, Invia at 490 and Registra at 400.
        btnAnnulla.Left = txtProvincia.Left + txtProvincia.Width - btnAnnulla.Width
        btnInvia.Left = btnAnnulla.Left - btnInvia.Width - 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        btnRegistra.Left = btnInvia.Left - btnRegistra.Width - 10 * MyGlobalScreen_Width_FattoreMoltiplicativo

        txtRegistrazione.Width = 100 * MyGlobalScreen_Width_FattoreMoltiplicativo

        'altezza bottoni
        tintMaxHeight = btnInvia.Height
        tintMaxHeight = Math.Max(tintMaxHeight, btnRegistra.Height)
        tintMaxHeight = Math.Max(tintMaxHeight, btnAnnulla.Height)
        tintMaxHeight = tintMaxHeight + CInt(40 * MyGlobalScreen_Height_FattoreMoltiplicativo)
        btnRegistra.Height = tintMaxHeight
        btnInvia.Height = tintMaxHeight
        btnAnnulla.Height = tintMaxHeight

        '----------------------SITO WEB-----------------------------------
        lblSito.Left = lblMail.Left
        ' Bottom-aligns the website label and link with the enlarged buttons. The support link
        ' goes directly above them with a 10-unit gap.
        lblSito.Top = btnRegistra.Top + btnRegistra.Height - txtSito.Height
        txtSito.Top = lblSito.Top
        txtSito.Left = lblSito.Left + lblSito.Width + 10 * MyGlobalScreen_Width_FattoreMoltiplicativo
        txtSupport.Top = lblSito.Top - txtSupport.Height - 10 * MyGlobalScreen_Height_FattoreMoltiplicativo

        txtSupport.Left = lblSito.Left

        ' The form size comes from the Annulla button's right and bottom edges plus a margin.
        ' Annulla must therefore stay the rightmost and lowest control.
        Me.Width = btnAnnulla.Left + btnAnnulla.Width + 20 * MyGlobalScreen_Width_FattoreMoltiplicativo
        Me.Height = btnAnnulla.Top + btnAnnulla.Height + 40 * MyGlobalScreen_Height_FattoreMoltiplicativo

        ' Right-aligns the toolbar tooltip area with the new form width and matches its height to
        ' the toolbar.
        tlbStandard.ToolTip.Left = Me.Width - tlbStandard.ToolTip.Width
        tlbStandard.ToolTip.Height = tlbStandard.Height

        Me.CenterToActiveScreen()
    End Sub

    Private Sub tlbBtnHelp_Click(sender As Object, e As EventArgs)
        If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
            ConfigurazioniSoftware.Help_Avvia("Registrazione")
        Else
            ConfigurazioniSoftware.Help_Avvia("Registration")
        End If
    End Sub

    ''' <summary>
    ''' Validates in stages, then saves the data, then starts the request. Either a surname or a
    ''' company name is required. Because of the ElseIf, a filled surname means only the tax-code
    ''' rule is applied, even when a company name is also present. The tax-code and VAT requirements
    ''' apply only to Italian users.
    ''' </summary>
    Private Sub btnInvia_Click(sender As Object, e As EventArgs)
        If txtCognome.Text.Trim.Length = 0 And txtRagioneSociale.Text.Trim.Length = 0 Then
            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(138) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(139),
                            ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
            Exit Sub
        ElseIf txtCognome.Text.Trim.Length > 0 Then
            If txtCodiceFiscale.Text.Trim.Length = 0 Then
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    txtCodiceFiscale.Focus()
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(184), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            End If
        ElseIf txtRagioneSociale.Text.Trim.Length > 0 Then
            If txtPartitaIva.Text.Trim.Length = 0 Then
                If ConfigurazioniSoftware.CurrentOptions.LinguaUtente = "ITALIANO" Then
                    txtPartitaIva.Focus()
                    MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(185), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    Exit Sub
                End If
            End If
        End If
        System.Text.RegularExpressions.Regex.IsMatch(txtMail.Text.Trim, "^([\w-\.]+)@((\[[0-9]{1,3}\.[0-9]{1,3}\.[0-9]{1,3}\.)|(([\w-]+\.)+))([a-zA-Z]{2,4}|[0-9]{1,3})(\]?)$")

        ' The wait cursor is set only after the early checks. Every exit from this point first
        ' restores the default cursor.
        Me.Cursor = Cursors.WaitCursor
        ' Checks required boxes in the order they were added: address, postcode, city, nation,
        ' then mail. It stops at the first empty one, shows that box's own message and gives it
        ' focus.
        For Each objTmp As Control In Me.Controls
            If TypeOf objTmp Is Configurazioni.MyTextBox Then
                With DirectCast(objTmp, Configurazioni.MyTextBox)
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg),
                                            ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            DirectCast(objTmp, Configurazioni.MyTextBox).Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next
        For Each objTmp As Control In panelPersonaFisica.Controls
            If TypeOf objTmp Is Configurazioni.MyTextBox Then
                With DirectCast(objTmp, Configurazioni.MyTextBox)
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg),
                                            ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            DirectCast(objTmp, Configurazioni.MyTextBox).Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next
        For Each objTmp As Control In panelPersonaGiuridica.Controls
            If TypeOf objTmp Is Configurazioni.MyTextBox Then
                With DirectCast(objTmp, Configurazioni.MyTextBox)
                    If .IndiceMsg <> 0 Then
                        If .Text.Trim.Length = 0 Then
                            Me.Cursor = Cursors.Default
                            MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(.IndiceMsg),
                                            ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                            DirectCast(objTmp, Configurazioni.MyTextBox).Focus()
                            Exit Sub
                        End If
                    End If
                End With
            End If
        Next
        ' The user data is written before any web or file step, so it stays saved even if the
        ' request cannot be sent. Richieste is always cleared here.
        With ConfigurazioniSoftware.CurrentUser
            .Cognome = txtCognome.Text.Trim
            .Nome = txtNome.Text.Trim
            .CodiceFiscale = txtCodiceFiscale.Text.Trim

            .RagioneSociale = txtRagioneSociale.Text.Trim
            .PartitaIva = txtPartitaIva.Text.Trim
            .CodiceFiscaleAzienda = txtCodiceFiscaleAzienda.Text.Trim
            .CodiceDestinatario = txtCodiceDestinatario.Text.Trim
            .Indirizzo = txtIndirizzo.Text.Trim
            .CAP = txtCap.Text.Trim
            .Citta = txtCitta.Text.Trim
            .Provincia = txtProvincia.Text.Trim
            .Nazione = txtNazione.Text.Trim
            .Mail = txtMail.Text.Trim
            .Richieste = String.Empty
            .Write()
        End With
        ' Opens the request page in the browser when the site answers. When the site does not
        ' answer, or anything throws, including the browser launch, it falls back to
        ' GenerateFileRequest.
        Try
            If FunzioniWeb.WebSiteIsAvailable() = False Then
                GenerateFileRequest()
            Else
                Process.Start(ConfigurazioniSoftware.GetSoftwareRequestsPage(GestioneLicenza, Configurazioni.RequestTypeEnum.RegistrationActivation))
            End If
        Catch ex As Exception
            GenerateFileRequest()
        End Try
        Me.Cursor = Cursors.Default
    End Sub

    ''' <summary>
    ''' After a Yes/No prompt that defaults to No, the user picks a folder, which starts at the root
    ''' of the drive that holds PercorsoFilesDB. An HTML file is written there whose script
    ''' redirects to the request page, so opening it in a browser later reaches the same request.
    ''' Cancelling either dialog writes nothing.
    ''' </summary>
    Private Sub GenerateFileRequest()
        If MessageBox.Show(ConfigurazioniSoftware.DescrizioniInLingua(179) & Environment.NewLine & ConfigurazioniSoftware.DescrizioniInLingua(180), ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.Messages.Attenzione),
                                MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2) = DialogResult.Yes Then
            Dim dlgFolder As New FolderBrowserDialog With {
                    .SelectedPath = IO.Directory.GetDirectoryRoot(ConfigurazioniSoftware.PercorsoFilesDB),
                    .ShowNewFolderButton = True
                }
            If dlgFolder.ShowDialog = DialogResult.OK Then
                ' WriteAllText replaces a same-named file already in the folder.
                IO.File.WriteAllText(dlgFolder.SelectedPath & "\quasavanRequest.html",
                                     "<html><head>" &
                                     "<script>location.href='" & ConfigurazioniSoftware.GetSoftwareRequestsPage(GestioneLicenza, Configurazioni.RequestTypeEnum.RegistrationActivation) & "';</script></head><body></body></html>")
            End If
            dlgFolder = Nothing
        End If
    End Sub
    ''' <summary>
    ''' Does nothing until CurrentUser has data, so the details must have been saved through the
    ''' send button first.
    ''' </summary>
    Private Sub btnRegistra_Click(sender As Object, e As EventArgs)
        If ConfigurazioniSoftware.CurrentUser.HasData Then
            With ConfigurazioniSoftware
                ' On a valid key, the key is stored and written, and frmAvvio is disposed after
                ' the confirmation message. On an invalid key, the in-memory key is cleared
                ' without writing, and the box is emptied and focused for a new attempt.
                If GestioneLicenza.TestaLicenza(txtRegistrazione.Text) = True Then
                    .CurrentUser.License.RegistrationKey = txtRegistrazione.Text
                    .CurrentUser.License.Write()
                    MessageBox.Show(.DescrizioniInLingua(131) & Environment.NewLine & Environment.NewLine &
                                    .DescrizioniInLingua(132), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Information)
                    .frmAvvio.Dispose()
                Else
                    .CurrentUser.License.RegistrationKey = String.Empty
                    MessageBox.Show(.DescrizioniInLingua(133), .DescrizioniInLingua(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Exclamation)
                    txtRegistrazione.Text = String.Empty
                    txtRegistrazione.Focus()
                End If
            End With
        End If
    End Sub

#End Region
End Class
