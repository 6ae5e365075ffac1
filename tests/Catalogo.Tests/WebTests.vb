Imports System.Net
Imports System.Reflection
Imports Configurazioni
Imports Xunit

''' <summary>
''' Update check, About, registration, maintenance check and help against the stand-in web site
''' (stubs/SitoWeb, an HTTP proxy on 127.0.0.1 that the test starts and sets as
''' WebRequest.DefaultWebProxy). Pages the program opens are recorded instead of shown (see Pagina).
''' </summary>
Public Class WebTests
    Implements IDisposable

    ''' <summary>
    ''' The same mail fills the registration form and is the user's mail for the maintenance check,
    ''' and both Richiesta and the logged verificaassistenza request must contain it, so changing it
    ''' changes every expected URL.
    ''' </summary>
    Private Const Mail As String = "mario.rossi@example.com"
    ''' <summary>The program's own name and site, as its constants give them.</summary>
    Private Shared ReadOnly Nome As String = New ConstantsClass().Application.NomeSoftware
    ''' <summary>
    ''' The tests expect the program to build its addresses from the same site constant with plain
    ''' http, so a program address under https would not match any expected URL.
    ''' </summary>
    Private Shared ReadOnly IndirizzoSito As String = "http://" & New ConstantsClass().Site.WebUrl
    ''' <summary>The registration request page for the details that Compila enters.</summary>
    Private Shared ReadOnly Richiesta As String = "http://shop.catalogsoftware.example?Email=" & Mail & "&Cognome=Rossi&Nome=Mario&Indirizzo=Via Roma 1&CAP=00100&Comune=Roma" &
        "&Provincia=RM&CodiceFiscale=RSSMRA80A01H501U&PartitaIVA=&CodiceDestinatario=&Nazione=Italia&Prod=" & Nome & "-rinnovo"
    ''' <summary>
    ''' xUnit creates a new instance for each test, so each test gets its own temporary folder of
    ''' recorder scripts and its own log, and Dispose deletes that folder.
    ''' </summary>
    Private ReadOnly Browser As String = PreparaBrowser()
    ''' <summary>
    ''' Every recorder script appends its argument to this log, one line per opened page, and
    ''' PagineAperte reads it back.
    ''' </summary>
    Private ReadOnly Registro As String = IO.Path.Combine(Browser, "aperte.txt")
    ''' <summary>
    ''' Captured at construction so Dispose can restore the process-wide default proxy, which
    ''' AvviaSito and the unreachable-site test replace.
    ''' </summary>
    Private ReadOnly ProxyPrima As IWebProxy = WebRequest.DefaultWebProxy
    ''' <summary>
    ''' Kept so the constructor can put Browser in front of it and Dispose can restore PATH exactly.
    ''' </summary>
    Private ReadOnly PathPrima As String = Environment.GetEnvironmentVariable("PATH")
    ''' <summary>
    ''' Filled from the site process's standard output on a reader thread, so every access locks the
    ''' list itself.
    ''' </summary>
    Private ReadOnly RichiesteSito As New List(Of String)
    ''' <summary>
    ''' Only AvviaSito sets it, so tests that never start the site leave it Nothing, and Dispose
    ''' checks for that.
    ''' </summary>
    Private Sito As Process
    ''' <summary>
    ''' A Windows Forms timer ticks only while messages are pumped, through Show, DoEvents or a
    ''' modal dialog's loop, so Chiusore_Tick runs only during those waits.
    ''' </summary>
    Private WithEvents Chiusore As New Timer With {.Interval = 200}
    ''' <summary>The folder a folder dialog is answered with; without one it is cancelled.</summary>
    Private CartellaRichiesta As String
    ''' <summary>The last download that told it was done.</summary>
    Private Download As WEBhtml

    ''' <summary>
    ''' Browser comes first on PATH so its scripts shadow any other xdg-open or page-named program,
    ''' and the timer starts here so dialogs opened in any test get handled.
    ''' </summary>
    Public Sub New()
        Environment.SetEnvironmentVariable("PATH", Browser & IO.Path.PathSeparator & PathPrima)
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", IO.Path.Combine(Browser, "help-viewer"))
        Chiusore.Start()
    End Sub

    <Fact>
    Public Sub Avvio_ControlloVecchio_OffreLaReleaseDelSito()
        ' With 14.0 as the site's latest release, the expected Rel parameter pairs the program's
        ' 13.2 with it.
        AvviaSito("14.0")
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentOptions.LinguaUtente = "ENGLISH"
            ' The last-check date is moved 30 days back before the main window opens, and after
            ' the window closes the test expects it reset to today.
            Config.CurrentOptions.DataTestAggiornamenti = Now.AddDays(-30)
            ' The recorder has to exist before the window opens, because Process.Start of an
            ' address without a recorder fails.
            Pagina(IndirizzoSito & "/update.php?p=" & Nome & "&Email=&Rel=13.2to14.0")
            Using Finestra As Form = Avvio.Programma.ApriFinestra(Config, New Licenza With {.ConfigurazioniSoftware = Config})
                Finestra.Show()
                ' PagineAperte(1) waits until one line is logged, and Single also fails if a
                ' second page was opened.
                Assert.Equal(IndirizzoSito & "/update.php?p=" & Nome & "&Email=&Rel=13.2to14.0", PagineAperte(1).Single)
            End Using
            Assert.Equal(Today, Config.CurrentOptions.DataTestAggiornamenti.Date)
        End Using
    End Sub

    <Fact>
    Public Sub About_MostraIDatiEApreGliAggiornamenti()
        AvviaSito("14.0")
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentOptions.LinguaUtente = "ITALIANO"
            Using Finestra As New About.About With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' Tutti recurses, so this collects the text of controls at every depth, not only
                ' the form's direct children.
                Dim Testi As List(Of String) = Tutti(Of Control)(Finestra).Select(Function(c) c.Text).ToList
                Assert.Contains(Nome, Testi)
                Assert.Contains(Config.Constants.Application.Versione, Testi)
                Assert.Contains(Testi, Function(t) t.StartsWith("13.2 ("))
                ' Single fails unless exactly one PictureBox on the form has an image.
                Assert.NotNull(Tutti(Of PictureBox)(Finestra).Single(Function(p) p.Image IsNot Nothing).Image)

                Pagina(IndirizzoSito & "/it/" & Nome & "-aggiornamenti.htm")
                ' Links are found by their text in the current language (description 788 here), so
                ' editing that description changes which link this finds.
                Clicca(Link(Finestra, Config.DescrizioniInLingua(788)))
                Assert.Equal(IndirizzoSito & "/it/" & Nome & "-aggiornamenti.htm", PagineAperte(1).Single)

                Dim Controllo As LinkLabel = Link(Finestra, Config.DescrizioniInLingua(787))
                Assert.True(Controllo.Visible)
                ' Recorders are prepared for both addresses the check link might open;
                ' PagineAperte(3) waits for the earlier page plus two more lines, but the
                ' assertion only needs the update.php one among them.
                Pagina(IndirizzoSito & "/it/" & Nome & "-aggiornamenti.htm?&Email=&Rel=13.2to14.0")
                Pagina(IndirizzoSito & "/update.php?p=" & Nome & "&Email=&Rel=13.2to14.0")
                Clicca(Controllo)
                Assert.Contains(IndirizzoSito & "/update.php?p=" & Nome & "&Email=&Rel=13.2to14.0", PagineAperte(3))
                Assert.True(Finestra.SoftwareEnd)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With a mail the maintenance check asks the licence server, whose stand-in refuses: the
    ''' update-check link stays hidden.
    ''' </summary>
    <Fact>
    Public Sub VerificaAssistenza_IlSitoRifiuta_AboutNascondeIlControllo()
        AvviaSito("14.0")
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' The mail is set before the form is created, so its check runs while the form is
            ' shown.
            Config.CurrentUser.Mail = Mail
            Using Finestra As New About.About With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Assert.False(Link(Finestra, Config.DescrizioniInLingua(787)).Visible)
            End Using
            SyncLock RichiesteSito
                ' Each output line of the site ends in "-> " and a status; the match needs the
                ' mail in the query and a 200 answer.
                Assert.Contains(RichiesteSito, Function(r) r.Contains("/verificaassistenza.php?user=" & Mail) AndAlso r.EndsWith("-> 200"))
            End SyncLock
        End Using
    End Sub

    <Fact>
    Public Sub Registrazione_InviaDati_ScriveDatiUtenteEApreLaRichiesta()
        AvviaSito("14.0")
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentOptions.LinguaUtente = "ITALIANO"
            Using Finestra As New Registrazione.Registrazione With {.ConfigurazioniSoftware = Config, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = Config}}
                Finestra.Show()
                ' With an empty mail the first send must show exactly one message and write no
                ' DatiUtente.xml; no page recorder exists yet, so any page opened here would also
                ' go unlogged.
                Compila(Finestra, String.Empty)
                Campo(Of Button)(Finestra, "btnInvia").PerformClick()
                Assert.Single(Amb.Messaggi)
                Assert.False(IO.File.Exists(IO.Path.Combine(Amb.Cartella, "DatiUtente.xml")))

                ' Every field of this URL mirrors a value that Compila enters, so any difference
                ' in order or encoding leaves Process.Start without a recorder, and the assertion
                ' then fails after the ten-second wait.
                Pagina(Richiesta)
                Compila(Finestra, Mail)
                Campo(Of Button)(Finestra, "btnInvia").PerformClick()
                Assert.True(IO.File.Exists(IO.Path.Combine(Amb.Cartella, "DatiUtente.xml")))
                Assert.Equal(Richiesta, PagineAperte(1).Single)
                ' Still only one message, so the successful send adds none.
                Assert.Single(Amb.Messaggi)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With the site unreachable the request goes into a page file, in the folder the user picks.
    ''' </summary>
    <Fact>
    Public Sub Registrazione_SitoIrraggiungibile_ScriveIlFileDiRichiesta()
        ' Binding to port 0 lets the system pick a free port, and stopping the listener leaves
        ' nothing listening there, so a proxy at that port refuses connections.
        Dim Chiuso As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Chiuso.Start()
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & CType(Chiuso.LocalEndpoint, IPEndPoint).Port)
        Chiuso.Stop()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentOptions.LinguaUtente = "ITALIANO"
            ' With this set, Chiusore answers the folder dialog with the test folder instead of
            ' cancelling it.
            CartellaRichiesta = Amb.Cartella
            Using Finestra As New Registrazione.Registrazione With {.ConfigurazioniSoftware = Config, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = Config}}
                Finestra.Show()
                Compila(Finestra, Mail)
                Campo(Of Button)(Finestra, "btnInvia").PerformClick()
            End Using
            Assert.Contains("location.href='" & Richiesta & "'", IO.File.ReadAllText(IO.Path.Combine(Amb.Cartella, New ConstantsClass().Site.WebUrl.Split("."c)(1) & "Request.html")))
        End Using
    End Sub

    <Fact>
    Public Sub Registrazione_ChiaveInventata_Rifiutata()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentUser.Cognome = "Rossi"
            Config.CurrentUser.Mail = Mail
            ' The user is written first, so the form opens on saved details that include the
            ' surname and the mail.
            Config.CurrentUser.Write()
            Using Finestra As New Registrazione.Registrazione With {.ConfigurazioniSoftware = Config, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = Config}}
                Finestra.Show()
                Campo(Of Control)(Finestra, "txtRegistrazione").Text = "ABCDE12345"
                Campo(Of Button)(Finestra, "btnRegistra").PerformClick()
                Assert.Contains(Config.DescrizioniInLingua(133), Assert.Single(Amb.Messaggi))
                ' After a rejected key the message must carry description 133 and the key field
                ' must be emptied.
                Assert.Equal(String.Empty, Campo(Of Control)(Finestra, "txtRegistrazione").Text)
            End Using
            ' A second Avvia on the same environment must still find the user in trial mode, so
            ' the rejected key changed nothing that was saved.
            Assert.Equal(ControlloTrialResult.TrialMode, Amb.Avvia().CurrentUser.Trial.Validita)
        End Using
    End Sub

    <Fact>
    Public Sub Help_ApreLaPaginaItaliana()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentOptions.LinguaUtente = "ITALIANO"
            Using Finestra As New Registrazione.Registrazione With {.ConfigurazioniSoftware = Config, .GestioneLicenza = New Licenza With {.ConfigurazioniSoftware = Config}}
                Finestra.Show()
                ' The form's toolstrips must hold exactly one ToolStripButton in all, the one that
                ' opens help.
                Tutti(Of ToolStrip)(Finestra).SelectMany(Function(t) t.Items.OfType(Of ToolStripButton)).Single.PerformClick()
                ' Help runs the viewer named by MONO_HELP_VIEWER, whose recorder logs any
                ' argument, so this test needs no page recorder.
                Assert.Equal("https://www.catalogsoftware.example/it/software-catalogazione-libri-quadri-collezioni-ricette-monete/help/", PagineAperte(1).Single)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The release that the forced update check downloads tells the time it took.
    ''' </summary>
    <Fact>
    Public Sub ControlloAggiornamenti_Scaricato_DiceIlTempo()
        ' The site reports the program's own release as the latest one.
        AvviaSito(New ConstantsClass().Application.Release)
        Using Amb As New Ambiente
            Dim Aggiornamento As New SoftwareUpdate With {.ConfigurazioniSoftware = Amb.Avvia()}
            ' The event is shared, so the handler is removed in Finally to keep later tests from
            ' calling back into this instance.
            AddHandler WEBhtml.WebHtml_Done, AddressOf Scaricato
            Try
                Aggiornamento.CheckForNewUpdates(True)
                Dim Limite As Date = Now.AddSeconds(10)
                ' Messages are pumped while waiting, for up to 10 seconds, until Scaricato stores
                ' the finished download.
                Do Until Download IsNot Nothing OrElse Now > Limite
                    Application.DoEvents()
                Loop
            Finally
                RemoveHandler WEBhtml.WebHtml_Done, AddressOf Scaricato
            End Try
            Assert.Null(Download.Exception)
            Assert.NotEqual(0UI, Download.TimeTook)
        End Using
    End Sub

    ''' <summary>
    ''' The ByRef parameter matches the event's signature, and the handler only keeps the sender for
    ''' the assertions.
    ''' </summary>
    Private Sub Scaricato(ByRef Sender As WEBhtml)
        Download = Sender
    End Sub

    ''' <summary>
    ''' A user request built while the web folder is missing fails; once the folder is back, the
    ''' next request is built.
    ''' </summary>
    <Fact>
    Public Sub RichiestaUtente_DopoUnErrore_SiCostruisceAncora()
        Using Amb As New Ambiente
            Dim Richieste As New UserWeb With {.ConfigurazioniSoftware = Amb.Avvia()}
            Dim CartellaWeb As String = IO.Path.Combine(Amb.Cartella, "Web")
            ' Without the Web folder, GetUserData must throw some IOException; recreating the
            ' folder empty is enough for the next call to build the request.
            IO.Directory.Delete(CartellaWeb, True)
            Assert.ThrowsAny(Of IO.IOException)(Function() Richieste.GetUserData("R", Mail))
            IO.Directory.CreateDirectory(CartellaWeb)
            Assert.Contains("<RegistrationEmail>" & Mail & "</RegistrationEmail>", Richieste.GetUserData("R", Mail))
        End Using
    End Sub

    ''' <summary>
    ''' Starts the stand-in on a free port with Release as the program's latest release and points
    ''' the program's requests at it.
    ''' </summary>
    Private Sub AvviaSito(Release As String)
        ' The release file is written in the per-test folder and passed to the site process as its
        ' second argument.
        Dim FileRelease As String = IO.Path.Combine(Browser, "release.txt")
        IO.File.WriteAllText(FileRelease, Nome & "=" & Release & vbLf)
        Dim Libero As New Sockets.TcpListener(IPAddress.Loopback, 0)
        Libero.Start()
        Dim Porta As Integer = CType(Libero.LocalEndpoint, IPEndPoint).Port
        ' The listener is stopped so the site process can bind the free port it found.
        Libero.Stop()
        ' From the test binaries' folder the path goes four levels up, then into the site's debug
        ' build.
        Dim Exe As String = IO.Path.GetFullPath(IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "../../../../stubs/SitoWeb/bin/Debug/SitoWeb.exe"))
        ' The site runs under mono with the exe, the port and the release file as arguments, and
        ' its output is redirected so each line lands in RichiesteSito.
        Sito = Process.Start(New ProcessStartInfo("mono", String.Format("""{0}"" {1} ""{2}""", Exe, Porta, FileRelease)) With {.UseShellExecute = False, .RedirectStandardOutput = True})
        AddHandler Sito.OutputDataReceived, Sub(s, e)
                                                If e.Data Is Nothing Then Return
                                                SyncLock RichiesteSito
                                                    RichiesteSito.Add(e.Data)
                                                End SyncLock
                                            End Sub
        Sito.BeginOutputReadLine()
        ' The first output line, or 20 seconds, marks the site as ready; the proxy points at it
        ' only after that.
        Dim Limite As Date = Now.AddSeconds(20)
        Do Until Now > Limite OrElse RichiesteSito.Count > 0
            Threading.Thread.Sleep(50)
        Loop
        WebRequest.DefaultWebProxy = New WebProxy("http://127.0.0.1:" & Porta)
    End Sub

    ''' <summary>
    ''' The pages opened so far, once there are at least Quante (or after 10 seconds).
    ''' </summary>
    Private Function PagineAperte(Quante As Integer) As List(Of String)
        ' Each pass re-reads the whole log, and after 10 seconds the pages found so far are
        ' returned anyway, so a missing page fails an assertion instead of hanging.
        Dim Limite As Date = Now.AddSeconds(10)
        Dim Pagine As New List(Of String)
        Do
            ' DoEvents lets the form under test and Chiusore run while the test waits.
            Application.DoEvents()
            If IO.File.Exists(Registro) Then Pagine = IO.File.ReadAllLines(Registro).ToList
            If Pagine.Count >= Quante OrElse Now > Limite Then Return Pagine
            Threading.Thread.Sleep(50)
        Loop
    End Function

    ''' <summary>
    ''' A folder, put first on PATH, holding the xdg-open that Process.Start of a URL is meant to run
    ''' and the help viewer (MONO_HELP_VIEWER) that Help.ShowHelp runs; each records its argument,
    ''' a page, in aperte.txt.
    ''' </summary>
    Private Shared Function PreparaBrowser() As String
        ' The GUID keeps concurrent runs and tests from sharing a folder.
        Dim Cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), "catalogo-browser-" & Guid.NewGuid.ToString("N"))
        For Each Nome As String In {"xdg-open", "help-viewer"}
            ' """$1""" makes each script log its first argument, quoted for the shell.
            Registratore(Cartella, Nome, """$1""")
        Next
        Return Cartella
    End Function

    ''' <summary>
    ''' Mono 6.8 finds xdg-open but never runs it, so Process.Start of a URL fails (mono/mono#19836);
    ''' it does run a program found on PATH under the URL's own name. The page the test expects gets
    ''' a recorder there, so that Process.Start(Indirizzo), and only that address, succeeds.
    ''' </summary>
    Private Sub Pagina(Indirizzo As String)
        Registratore(Browser, Indirizzo.Replace("://", ":/"), "'" & Indirizzo & "'")
    End Sub

    Private Shared Sub Registratore(Cartella As String, Nome As String, Argomento As String)
        ' Nome may contain slashes, so the folders on the way are created first.
        Dim Percorso As String = Cartella & "/" & Nome
        IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Percorso))
        ' Both kinds of recorder are created with Browser as Cartella, so they all append to the
        ' one aperte.txt.
        IO.File.WriteAllText(Percorso, "#!/bin/sh" & vbLf & "printf '%s\n' " & Argomento & " >> '" & Cartella & "/aperte.txt'" & vbLf)
        ' The test waits for chmod so the script is executable before anything tries to run it.
        Process.Start("chmod", "+x """ & Percorso & """").WaitForExit()
    End Sub

    ''' <summary>
    ''' Cancels the collection picker that the main window opens after its start checks; answers a
    ''' folder dialog (Mono's DialogForm of a FolderBrowserDialog) with CartellaRichiesta.
    ''' </summary>
    Private Sub Chiusore_Tick(sender As Object, e As EventArgs) Handles Chiusore.Tick
        ' ToList takes a copy first, because closing a form changes Application.OpenForms during
        ' the loop.
        For Each Finestra As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) TypeOf f Is Ricerca.Collezione OrElse f.GetType.Name = "DialogForm").ToList
            ' Mono's non-public "owner" field is read by reflection; the collection picker has no
            ' such FolderBrowserDialog, so it falls through to Close.
            Dim Dialogo As FolderBrowserDialog = TryCast(Finestra.GetType.GetField("owner", BindingFlags.NonPublic Or BindingFlags.Instance)?.GetValue(Finestra), FolderBrowserDialog)
            If Dialogo IsNot Nothing AndAlso CartellaRichiesta IsNot Nothing Then
                Dialogo.SelectedPath = CartellaRichiesta
                ' Setting DialogResult on a modal form ends it with OK, and the dialog then
                ' returns the SelectedPath set above.
                Finestra.DialogResult = DialogResult.OK
            Else
                Finestra.Close()
            End If
        Next
    End Sub

    ''' <summary>
    ''' Enters a person's details in Registrazione, with the given mail.
    ''' </summary>
    Private Shared Sub Compila(Finestra As Form, Indirizzo As String)
        ' Only the mail varies; every other value must stay equal to the one in Richiesta.
        For Each Dato As KeyValuePair(Of String, String) In New Dictionary(Of String, String) From {
                {"txtCognome", "Rossi"}, {"txtNome", "Mario"}, {"txtCodiceFiscale", "RSSMRA80A01H501U"}, {"txtIndirizzo", "Via Roma 1"},
                {"txtCap", "00100"}, {"txtCitta", "Roma"}, {"txtProvincia", "RM"}, {"txtNazione", "Italia"}, {"txtMail", Indirizzo}}
            Campo(Of Control)(Finestra, Dato.Key).Text = Dato.Value
        Next
    End Sub

    Private Shared Function Tutti(Of T As Control)(Contenitore As Control) As IEnumerable(Of T)
        ' The form's direct children of type T come first, then, child by child, each child's own
        ' matches at any depth.
        Return Contenitore.Controls.OfType(Of T).Concat(Contenitore.Controls.Cast(Of Control).SelectMany(Function(c) Tutti(Of T)(c)))
    End Function

    Private Shared Function Link(Finestra As Form, Testo As String) As LinkLabel
        ' Single fails if no link has that text or if more than one does.
        Return Tutti(Of LinkLabel)(Finestra).Single(Function(l) l.Text = Testo)
    End Function

    Private Shared Sub Clicca(Collegamento As LinkLabel)
        ' The protected OnLinkClicked is called by reflection with the first link, raising
        ' LinkClicked as a click would, without mouse input.
        GetType(LinkLabel).GetMethod("OnLinkClicked", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Collegamento, {New LinkLabelLinkClickedEventArgs(Collegamento.Links(0))})
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The timer stops first, the proxy and environment are restored next, then the site
        ' process is killed and the folder deleted.
        Chiusore.Stop()
        WebRequest.DefaultWebProxy = ProxyPrima
        Environment.SetEnvironmentVariable("PATH", PathPrima)
        Environment.SetEnvironmentVariable("MONO_HELP_VIEWER", Nothing)
        If Sito IsNot Nothing Then
            Sito.Kill()
            Sito.Dispose()
        End If
        IO.Directory.Delete(Browser, True)
    End Sub

End Class
