Imports System.Net
Imports System.Net.Sockets
Imports Configurazioni
Imports NPOI.SS.UserModel
Imports Xunit

''' <summary>
''' Utilita as the main window's menu opens it: backup and restore through the Backup form, the
''' backup reminder, sending the archives to the support's FTP server, XLS/XLSX to XML.
''' </summary>
Public Class UtilitaTests

    <Fact>
    Public Sub Utilita_SalvaERipristinaUnCatalogo()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 60)
            Dim Copie As String = Amb.Cartella & "/Copie/"
            IO.Directory.CreateDirectory(Copie)

            UsaBackup(Config, 43, Copie)
            Assert.True(IO.File.Exists(Copie & "LIBRI/LIBRI DefinizioneCampi.xml"))
            Assert.True(IO.File.Exists(Copie & "LIBRI/Dati/A0000000002.xml"))

            Dim Archivio As New Archivi With {.ConfigurazioniSoftware = Config}
            Archivio.GeneraArchivioCompleto("LIBRI")
            Archivio.Gestione_List(1).Rows.Find(5)("C1") = "Cambiato"
            Archivio.Gestione_List(2).Rows.Clear()
            Archivio.SaveTable("LIBRI", Archivio.Gestione_List(1))
            Archivio.SaveTable("LIBRI", Archivio.Gestione_List(2))

            ' The restore from the main window's menu, with the changed archive loaded: the window
            ' shows the restored records, and a Salva after it keeps them.
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                UsaBackup(Config, 81, Copie, Finestra)
                Assert.Equal(60, Finestra.Ricerca.dvRicerca.Count)
                Finestra.Scheda.Apri(7)
                Finestra.Scheda.Salva()
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            Assert.Equal("Libro 5", Riletto.dtGestioneGlobale.Rows.Find(5)("C1"))
            Assert.Equal(60, Riletto.dtGestioneGlobale.Rows.Count)
            Assert.Equal(2, Amb.Messaggi.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The reminder as the main window asks it: not for a backup made days after the last change,
    ''' yes once records are saved again (the Backup form opens, and backs LIBRI up), then no more.
    ''' </summary>
    <Fact>
    Public Sub Promemoria_ApreIlBackupSoloDopoUnaModifica()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Aperte As Integer = 0
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config),
                  Sorveglia As Timer = AllApertura(Of Utilita.Backup)(Sub(f)
                                                                          Aperte += 1
                                                                          ScegliLIBRI(f, Amb.Cartella & "/Copie/")
                                                                      End Sub)
                Finestra.ControllaBackup()
                Retrodata(Config, Modifica:=5, Salvataggio:=2)
                Finestra.ControllaBackup()
                Assert.Equal(0, Aperte)

                Amb.AggiungiSchede(Config, 3)
                Retrodata(Config)
                Finestra.ControllaBackup()
                Assert.Equal(1, Aperte)
                Assert.True(IO.File.Exists(Amb.Cartella & "/Copie/LIBRI/Dati/A0000000001.xml"))

                Retrodata(Config)
                Finestra.ControllaBackup()
                Assert.Equal(1, Aperte)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The reminder after a backup of LIBRI when Copie.xml lists only ALTRO, saved since.
    ''' </summary>
    <Fact>
    Public Sub Promemoria_DopoIlBackupDiUnArchivioNonElencato()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim GestioneBackup As New Configurazioni.Backup With {.ConfigurazioniSoftware = Config}
            GestioneBackup.OpenDb()
            GestioneBackup.dtCopie.Rows(0)("Archivio") = "ALTRO"
            GestioneBackup.dtCopie.Rows(0)("UltimoSalvataggio") = Now
            GestioneBackup.dsCopie.WriteXml(Config.PercorsoFilesCopie & "Copie.xml", XmlWriteMode.WriteSchema)
            GestioneBackup.SalvataggioArchivi("LIBRI", Amb.Cartella & "/")
            Retrodata(Config)
            Assert.False(GestioneBackup.HasSegnalazione())
        End Using
    End Sub

    ''' <summary>
    ''' A restore from Utilità out of a folder that holds no backup of LIBRI tells why, with no
    ''' completion message, and leaves its records.
    ''' </summary>
    <Fact>
    Public Sub Ripristino_SenzaCopiaLasciaIDati()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Dim GestioneBackup As New Configurazioni.Backup With {.ConfigurazioniSoftware = Config}
            GestioneBackup.SalvataggioArchivi("LIBRI", Amb.Cartella & "/Copie/")
            UsaBackup(Config, 81, Amb.Cartella & "/")
            Assert.True(IO.File.Exists(Config.PercorsoFilesDB & "LIBRI/A0000000001.xml"))
            Assert.DoesNotContain(Amb.Messaggi, Function(m) m.Contains(Config.DescrizioniInLingua(186)))
            Assert.Single(Amb.Messaggi)
        End Using
    End Sub

    ''' <summary>
    ''' The send job against a real FTP server (Debian's python3-pyftpdlib) on this machine, with
    ''' the code's host name pointed here; the site check goes through a proxy that answers 200.
    ''' The server's account is the start's setting: the part's own texts do not hold it.
    ''' </summary>
    <Fact>
    Public Sub Utilita_InviaGliArchiviAlServerFtp()
        Const Host As String = "ftp.assistenza.example"
        Dim Impostazioni As Specialized.NameValueCollection = System.Configuration.ConfigurationManager.AppSettings
        Dim Parte As String = BitConverter.ToString(IO.File.ReadAllBytes(GetType(Utilita.Utilita).Assembly.Location))
        Assert.DoesNotContain(BitConverter.ToString(Text.Encoding.Unicode.GetBytes(Impostazioni("FtpAssistenzaPassword"))), Parte)
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Config.CurrentUser.Mail = "Mario.Rossi@posta.it"
            Config.CurrentUser.Write()
            Config.CurrentUser.Read()
            Dim Radice As String = Amb.Cartella & "/ftp"
            IO.Directory.CreateDirectory(Radice & "/" & New ConstantsClass().Site.ArchiviPath & "/mario.rossi_at_posta.it")
            If Not IO.File.ReadAllLines("/etc/hosts").Any(Function(r) r.Split({" "c, ControlChars.Tab}, StringSplitOptions.RemoveEmptyEntries).Skip(1).Contains(Host)) Then
                IO.File.AppendAllText("/etc/hosts", vbLf & "127.0.0.1 " & Host & vbLf)
            End If

            Using Sito As New SitoCheRisponde,
                  Server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", "-m pyftpdlib -i 127.0.0.1 -p 21217 -w -u " & Impostazioni("FtpAssistenzaUtente") & " -P " & Impostazioni("FtpAssistenzaPassword") & " -d " & Radice) With {.UseShellExecute = False, .RedirectStandardError = True})
                Try
                    For Tentativo As Integer = 1 To 50
                        Try
                            Using Prova As New TcpClient("127.0.0.1", 21217)
                            End Using
                            Exit For
                        Catch ex As SocketException
                            Threading.Thread.Sleep(200)
                        End Try
                    Next
                    Using Clicca As Timer = AllApertura(Of Utilita.Utilita)(Sub(u) Bottone(u, Config.DescrizioniInLingua(754)).PerformClick()),
                          Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = Config}
                        Finestra.ShowDialog()
                    End Using
                Finally
                    Server.Kill()
                End Try
            End Using

            Dim Arrivo As String = Radice & "/" & New ConstantsClass().Site.ArchiviPath & "/mario.rossi_at_posta.it_1/"
            Assert.Equal(IO.File.ReadAllText(Config.PercorsoFilesDB.Replace("\", "/") & "LIBRI/A0000000001.xml"), IO.File.ReadAllText(Arrivo & "LIBRI/A0000000001.xml"))
            Assert.True(IO.File.Exists(Arrivo & "Cataloghi.xml"))
            Assert.False(IO.File.Exists(Arrivo & "LIBRI/LEGGIMI.txt"))
            Assert.Equal(2, Amb.Messaggi.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A folder with an .xls and an .xlsx (sheet Foglio1) gets one XML file each with their rows;
    ''' a workbook without Foglio1 gets a message and no file.
    ''' </summary>
    <Fact>
    Public Sub Utilita_ConverteXlsEXlsxInXml()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentUser.Mail = "utente4@cliente4.example"
            Dim Cartella As String = Amb.Cartella & "/Excel"
            IO.Directory.CreateDirectory(Cartella)
            ScriviCartella(New NPOI.HSSF.UserModel.HSSFWorkbook, Cartella & "/vecchio.xls", "Foglio1")
            ScriviCartella(New NPOI.XSSF.UserModel.XSSFWorkbook, Cartella & "/nuovo.xlsx", "Foglio1")
            ScriviCartella(New NPOI.XSSF.UserModel.XSSFWorkbook, Cartella & "/altro.xlsx", "Sheet1")

            Using Sfoglia As Timer = AllApertura(Of Form)(Sub(f)
                                                              CType(f.GetType.GetField("owner", Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).GetValue(f), FolderBrowserDialog).SelectedPath = Cartella
                                                              f.DialogResult = DialogResult.OK
                                                          End Sub, Function(f) f.GetType.Name = "DialogForm"),
                  Clicca As Timer = AllApertura(Of Utilita.Utilita)(Sub(u)
                                                                         Bottone(u, "Conversione XLS to XML").PerformClick()
                                                                         u.Close()
                                                                     End Sub),
                  Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = Config}
                Finestra.ShowDialog()
            End Using

            For Each Nome As String In {"vecchio", "nuovo"}
                Using Letto As New DataSet
                    Letto.ReadXml(Cartella & "/" & Nome & ".xml")
                    Dim Righe As DataTable = Letto.Tables("ImportTable")
                    Assert.Equal(2, Righe.Rows.Count)
                    Assert.Equal("Libro 2", Righe.Rows(1)("Titolo"))
                    Assert.Equal(20.5, CDbl(Righe.Rows(1)("Prezzo")))
                End Using
            Next
            Assert.False(IO.File.Exists(Cartella & "/altro.xml"))
            Assert.Single(Amb.Messaggi)
        End Using
    End Sub

    <Fact>
    Public Sub Utilita_ImportSoloPerLeMailElencate()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Config.CurrentUser.Mail = "mario.rossi@posta.it"
            Using Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Assert.False(Bottone(Finestra, "Conversione XLS to XML").Visible)
                Assert.False(Bottone(Finestra, Config.DescrizioniInLingua(763)).Visible)
                Assert.True(Bottone(Finestra, Config.DescrizioniInLingua(754)).Visible)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Runs Azione on each form of type T (that Filtro picks) once it shows, until disposed.
    ''' </summary>
    Private Shared Function AllApertura(Of T As Form)(Azione As Action(Of T), Optional Filtro As Func(Of T, Boolean) = Nothing) As Timer
        Dim Fatte As New HashSet(Of Form)
        Dim Orologio As New Timer With {.Interval = 200}
        AddHandler Orologio.Tick, Sub()
                                      For Each Finestra As T In Application.OpenForms.OfType(Of T).Where(Function(f) f.Visible AndAlso (Filtro Is Nothing OrElse Filtro(f)) AndAlso Fatte.Add(f)).ToList
                                          Azione(Finestra)
                                      Next
                                  End Sub
        Orologio.Start()
        Return Orologio
    End Function

    Private Shared Function Bottone(Finestra As Form, Testo As String) As MyButton
        Return Finestra.Controls.OfType(Of MyButton).First(Function(b) b.Text = Testo)
    End Function

    ''' <summary>
    ''' Utilita's backup (43) or restore (81) button, then LIBRI from Cartella in the Backup form,
    ''' closed if it stays open; Utilita opened from Principale's menu when given.
    ''' </summary>
    Private Shared Sub UsaBackup(Config As ConfigurazioniSoftware, Indice As Integer, Cartella As String, Optional Principale As Avvio.FormPrincipale = Nothing)
        Using Scegli As Timer = AllApertura(Of Utilita.Backup)(Sub(f)
                                                                   ScegliLIBRI(f, Cartella)
                                                                   ' A failed restore leaves the form open.
                                                                   If Not f.IsDisposed Then f.Close()
                                                               End Sub),
              Clicca As Timer = AllApertura(Of Utilita.Utilita)(Sub(u)
                                                  Bottone(u, Config.DescrizioniInLingua(Indice)).PerformClick()
                                                  u.Close()
                                              End Sub),
              Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = Config}
            If Principale Is Nothing Then
                Finestra.ShowDialog()
            Else
                ' The window's Load sets its menu up (it is not shown, so as not to open Collezione).
                GetType(Form).GetMethod("OnLoad", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(Principale, {EventArgs.Empty})
                Campo(Of ToolStripItem)(Principale, "mnuUtilita").PerformClick()
            End If
        End Using
    End Sub

    ''' <summary>In the Backup form: LIBRI ticked, Cartella as the path, OK.</summary>
    Private Shared Sub ScegliLIBRI(Finestra As Utilita.Backup, Cartella As String)
        For Each Riga As DataRowView In CType(Finestra.Controls.OfType(Of MyDataGrid).First, DataGridView).DataSource
            If Riga("Archivio").ToString = "LIBRI" Then Riga.Row("Seleziona") = True
        Next
        Finestra.Controls.OfType(Of MyTextBox).First.Text = Cartella
        Bottone(Finestra, Finestra.ConfigurazioniSoftware.DescrizioniInLingua(46)).PerformClick()
    End Sub

    ''' <summary>
    ''' Copie.xml as if the last reminder was 40 days ago and, when given, LIBRI last changed and
    ''' saved so many days ago.
    ''' </summary>
    Private Shared Sub Retrodata(Config As ConfigurazioniSoftware, Optional Modifica As Integer = 0, Optional Salvataggio As Integer = 0)
        Using Copie As New DataSet
            Copie.ReadXml(Config.PercorsoFilesCopie & "Copie.xml")
            Copie.Tables("PARAMETRI").Rows(0)("UltimaSegnalazione") = Now.AddDays(-40)
            If Modifica > 0 Then Copie.Tables(0).Rows.Find("LIBRI")("UltimaModifica") = Now.AddDays(-Modifica)
            If Salvataggio > 0 Then Copie.Tables(0).Rows.Find("LIBRI")("UltimoSalvataggio") = Now.AddDays(-Salvataggio)
            Copie.WriteXml(Config.PercorsoFilesCopie & "Copie.xml", XmlWriteMode.WriteSchema)
        End Using
    End Sub

    ''' <summary>A workbook with sheet Foglio: Titolo, Prezzo, then Libro 1 10 and Libro 2 20.5.</summary>
    Private Shared Sub ScriviCartella(Cartella As IWorkbook, Percorso As String, Foglio As String)
        Dim Sheet As ISheet = Cartella.CreateSheet(Foglio)
        Dim Righe(,) As Object = {{"Titolo", "Prezzo"}, {"Libro 1", 10.0}, {"Libro 2", 20.5}}
        For r As Integer = 0 To 2
            Dim Riga As IRow = Sheet.CreateRow(r)
            Riga.CreateCell(0).SetCellValue(CStr(Righe(r, 0)))
            If r = 0 Then Riga.CreateCell(1).SetCellValue(CStr(Righe(r, 1))) Else Riga.CreateCell(1).SetCellValue(CDbl(Righe(r, 1)))
        Next
        Using Flusso As New IO.FileStream(Percorso, IO.FileMode.Create)
            Cartella.Write(Flusso)
        End Using
        Cartella.Close()
    End Sub

    ''' <summary>
    ''' The maker's site for WebSiteIsAvailable: a proxy on this machine that answers every
    ''' request with 200, set as WebRequest.DefaultWebProxy until disposed.
    ''' </summary>
    Private Class SitoCheRisponde
        Implements IDisposable

        Private ReadOnly Ascolto As New TcpListener(IPAddress.Loopback, 0)
        Private ReadOnly ProxyPrima As IWebProxy = WebRequest.DefaultWebProxy

        Public Sub New()
            Ascolto.Start()
            WebRequest.DefaultWebProxy = New WebProxy("127.0.0.1", CType(Ascolto.LocalEndpoint, IPEndPoint).Port)
            Ascolto.BeginAcceptTcpClient(AddressOf Rispondi, Nothing)
        End Sub

        Private Sub Rispondi(Esito As IAsyncResult)
            Try
                Using Cliente As TcpClient = Ascolto.EndAcceptTcpClient(Esito), Lettore As New IO.StreamReader(Cliente.GetStream)
                    Do While Not String.IsNullOrEmpty(Lettore.ReadLine())
                    Loop
                    Dim Risposta As Byte() = System.Text.Encoding.ASCII.GetBytes("HTTP/1.0 200 OK" & vbCrLf & "Content-Length: 0" & vbCrLf & vbCrLf)
                    Cliente.GetStream.Write(Risposta, 0, Risposta.Length)
                End Using
                Ascolto.BeginAcceptTcpClient(AddressOf Rispondi, Nothing)
            Catch ex As Exception
            End Try
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Ascolto.Stop()
            WebRequest.DefaultWebProxy = ProxyPrima
        End Sub

    End Class

End Class
