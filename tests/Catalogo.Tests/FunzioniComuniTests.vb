Imports FunzioniComuni
Imports Xunit

Public Class FunzioniComuniTests

    <Fact>
    Public Sub Stringhe_TaglianoRipetonoEPulisconoLaMail()
        Dim Stringhe As New FormattaStringhe
        ' String_Repeat("0", 9) & "12" gives the 11 characters "00000000012". Stringa_Destra keeps
        ' the rightmost 10, so one zero is dropped and "0000000012" is left.
        Assert.Equal("0000000012", Stringhe.Stringa_Destra(Stringhe.String_Repeat("0", 9) & "12", 10))
        ' A string shorter than the requested length comes back whole, with no padding added.
        Assert.Equal("ab", Stringhe.Stringa_Destra("ab", 5))
        ' The address comes back lowercased, with "@" replaced by "_at_".
        Assert.Equal("mario.rossi_at_posta.it", Stringhe.Mail_to_String("Mario.Rossi@posta.it"))
    End Sub

    <Fact>
    Public Sub Files_CreanoCancellanoEImmaginiRidotte()
        Dim Files As New GestioneFiles
        ' The GUID folder is unique to each run. The two nested levels a and b make Create build
        ' parents that don't exist yet.
        Dim Cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"), "a", "b")
        Assert.True(Files.Directory.Create(Cartella))
        Assert.False(Files.File.TestaEsistenza(Cartella & "/manca.xml"))
        ' Deleting a file that doesn't exist must not throw; the test passes only if this call
        ' returns normally.
        Files.File.Delete(Cartella & "/manca.xml")

        Dim Originale As String = Cartella & "/foto.png"
        Using Immagine As New Bitmap(400, 200)
            Immagine.Save(Originale, Imaging.ImageFormat.Png)
        End Using
        ' A 400×200 image reduced to width 100 keeps its proportions: 200 × 100 / 400 = 50.
        Dim Ridotta As New ImageClass(Originale, 100, Nothing)
        Assert.Equal(100, Ridotta.Width)
        Assert.Equal(50, Ridotta.Height)
        Assert.True(Ridotta.SaveToFile(Cartella & "/ridotta.png"))
        ' With width 0 the reloaded image keeps the 50-pixel height it was saved with.
        Assert.Equal(50, New ImageClass(Cartella & "/ridotta.png", 0, Nothing).Height)

        ' Two GetDirectoryName steps climb from …/guid/a/b to …/guid, so the whole test tree is
        ' removed.
        Assert.True(Files.Directory.Delete(IO.Path.GetDirectoryName(IO.Path.GetDirectoryName(Cartella))))
        Assert.False(Files.Directory.TestaEsistenza(Cartella))
    End Sub

    ''' <summary>
    ''' The FTP client against a real FTP server (Debian's python3-pyftpdlib) on this machine.
    ''' </summary>
    <Fact>
    Public Sub Ftp_CaricaInUnaCartellaLibera()
        Dim Radice As String = IO.Path.Combine(IO.Path.GetTempPath(), Guid.NewGuid.ToString("N"))
        Dim Locale As String = Radice & "/locale/"
        IO.Directory.CreateDirectory(Radice & "/server/archivi/cliente")
        IO.Directory.CreateDirectory(Locale & "LIBRI")
        IO.File.WriteAllText(Locale & "Cataloghi.xml", "<a/>")
        IO.File.WriteAllText(Locale & "LIBRI/A0000000001.xml", "<b/>")
        IO.File.WriteAllText(Locale & "note.txt", "no")

        ' Random.Next excludes its upper bound, so the port is between 30000 and 39999.
        Dim Porta As Integer = New Random().Next(30000, 40000)
        ' The -w option gives write permission and -d roots the server at Radice/server, so
        ' uploads land in local folders the test can read back.
        Using Server As Process = Process.Start(New ProcessStartInfo("/usr/bin/python3", String.Format("-m pyftpdlib -i 127.0.0.1 -p {0} -w -u utente -P segreta -d {1}/server", Porta, Radice)) With {.UseShellExecute = False, .RedirectStandardError = True})
            Try
                Dim Web As New GestioneWeb
                ' The server starts in the background, so the connection is retried up to 50 times
                ' 200 ms apart, about ten seconds in all.
                For Tentativo As Integer = 1 To 50
                    If Web.ApriFtp("127.0.0.1", "utente", "segreta", Porta) Then Exit For
                    Threading.Thread.Sleep(200)
                Next
                ' "cliente" already exists under archivi, so the first free name is cliente_1.
                Dim Libera As String = Web.Directory.FindFreePath("archivi", "cliente")
                Assert.Equal("cliente_1", Libera)
                ' Only *.xml files are sent, including the one in the LIBRI subfolder; note.txt
                ' stays behind, as the asserts below check.
                Assert.True(Web.Directory.Upload(Locale, "archivi/" & Libera, "*.xml", True))
                Web.Close()

                Dim Arrivo As String = Radice & "/server/archivi/cliente_1/"
                Assert.True(IO.File.Exists(Arrivo & "Cataloghi.xml"))
                Assert.Equal("<b/>", IO.File.ReadAllText(Arrivo & "LIBRI/A0000000001.xml"))
                Assert.False(IO.File.Exists(Arrivo & "note.txt"))
                Assert.False(New GestioneWeb().ApriFtp("127.0.0.1", "utente", "sbagliata", Porta))
            Finally
                ' Kill runs in Finally so the server is stopped even when an assertion fails.
                Server.Kill()
            End Try
        End Using
    End Sub

End Class
