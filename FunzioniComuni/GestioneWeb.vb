Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Text.RegularExpressions

''' <summary>
''' Tests the connection to the web site and sends files to an FTP server. The FTP part is a
''' small client of its own: one control connection kept open from ApriFtp to Close, binary
''' transfers, passive mode. Remote paths use "/" and are relative to the login folder unless
''' they start with "/".
''' </summary>
Public Class GestioneWeb

    ''' <summary>The site WebSiteIsAvailable tries when no address is given.</summary>
    Public Const SitoWeb As String = "http://www.quasavan.com/"

    Private Const TimeoutFtp As Integer = 30000
    Private ReadOnly Codifica As New UTF8Encoding(False)

    Private Controllo As TcpClient
    Private Flusso As NetworkStream
    Private Lettore As StreamReader
    Private CartellaIniziale As String = "/"
    Private UltimaRisposta As String = String.Empty

    Public ReadOnly Property Directory As FtpDirectoryClass

    Public Sub New()
        Directory = New FtpDirectoryClass(Me)
    End Sub

    ''' <summary>
    ''' True when the site answers an HTTP request within a few seconds with a status below 500
    ''' (a redirect or a missing page still proves the connection works). The request goes
    ''' through WebRequest.DefaultWebProxy like any other request of the program.
    ''' </summary>
    Public Function WebSiteIsAvailable(Optional ByVal Indirizzo As String = SitoWeb) As Boolean
        Try
            Dim Richiesta As HttpWebRequest = CType(WebRequest.Create(Indirizzo), HttpWebRequest)
            Richiesta.Timeout = 5000
            Richiesta.ReadWriteTimeout = 5000
            Richiesta.AllowAutoRedirect = False
            Using Risposta As HttpWebResponse = CType(Richiesta.GetResponse(), HttpWebResponse)
                Return CInt(Risposta.StatusCode) < 500
            End Using
        Catch ex As WebException When TypeOf ex.Response Is HttpWebResponse
            Using Risposta As HttpWebResponse = CType(ex.Response, HttpWebResponse)
                Return CInt(Risposta.StatusCode) < 500
            End Using
        Catch ex As Exception
            Return False
        End Try
    End Function

    ''' <summary>
    ''' Connects and logs in, closing any connection opened before. False when the server cannot
    ''' be reached or refuses the login.
    ''' </summary>
    Public Function ApriFtp(ByVal Server As String, ByVal Utente As String, ByVal Password As String, Optional ByVal Porta As Integer = 21) As Boolean
        Close()
        Try
            Controllo = Connetti(Server, Porta)
            Flusso = Controllo.GetStream()
            Lettore = New StreamReader(Flusso, Codifica)
            If Risposta() <> 220 Then Throw New IOException(UltimaRisposta)
            Dim Codice As Integer = Comando("USER " & Utente)
            If Codice = 331 Then Codice = Comando("PASS " & Password)
            If Codice <> 230 Then Throw New IOException(UltimaRisposta)
            If Comando("TYPE I") <> 200 Then Throw New IOException(UltimaRisposta)
            Comando("OPTS UTF8 ON")
            CartellaIniziale = "/"
            If Comando("PWD") = 257 Then
                Dim m As Match = Regex.Match(UltimaRisposta, """((?:[^""]|"""")*)""")
                If m.Success Then CartellaIniziale = m.Groups(1).Value.Replace("""""", """")
            End If
            Return True
        Catch ex As Exception
            Close()
            Return False
        End Try
    End Function

    ''' <summary>Logs out and closes the FTP connection, if one is open.</summary>
    Public Sub Close()
        If Controllo IsNot Nothing Then
            Try
                If Controllo.Connected Then Comando("QUIT")
            Catch ex As Exception
            End Try
            If Lettore IsNot Nothing Then Lettore.Dispose()
            If Flusso IsNot Nothing Then Flusso.Dispose()
            Controllo.Close()
        End If
        Lettore = Nothing
        Flusso = Nothing
        Controllo = Nothing
    End Sub

    Private ReadOnly Property Connesso As Boolean
        Get
            Return Controllo IsNot Nothing AndAlso Controllo.Connected
        End Get
    End Property

    Private Shared Function Connetti(ByVal Server As String, ByVal Porta As Integer) As TcpClient
        Dim Client As New TcpClient()
        If Not Client.ConnectAsync(Server, Porta).Wait(TimeoutFtp) Then
            Client.Close()
            Throw New TimeoutException(Server)
        End If
        Client.ReceiveTimeout = TimeoutFtp
        Client.SendTimeout = TimeoutFtp
        Return Client
    End Function

    ''' <summary>Reads one reply, multi-line ones included, and returns its code.</summary>
    Private Function Risposta() As Integer
        Dim Riga As String = Lettore.ReadLine()
        If Riga Is Nothing OrElse Riga.Length < 3 Then Throw New IOException("FTP connection closed")
        Dim Testo As New StringBuilder(Riga)
        If Riga.Length > 3 AndAlso Riga(3) = "-"c Then
            Dim Fine As String = Riga.Substring(0, 3) & " "
            Do
                Riga = Lettore.ReadLine()
                If Riga Is Nothing Then Throw New IOException("FTP connection closed")
                Testo.AppendLine().Append(Riga)
            Loop Until Riga.StartsWith(Fine)
        End If
        UltimaRisposta = Testo.ToString
        Return Integer.Parse(Riga.Substring(0, 3))
    End Function

    Private Function Comando(ByVal Testo As String) As Integer
        Dim Dati() As Byte = Codifica.GetBytes(Testo & vbCrLf)
        Flusso.Write(Dati, 0, Dati.Length)
        Return Risposta()
    End Function

    ''' <summary>Opens a passive data connection (PASV, or EPSV when PASV is refused).</summary>
    Private Function ApriDati() As TcpClient
        Dim Porta As Integer
        If Comando("PASV") = 227 Then
            Dim m As Match = Regex.Match(UltimaRisposta, "(\d+),(\d+),(\d+),(\d+),(\d+),(\d+)")
            If Not m.Success Then Throw New IOException(UltimaRisposta)
            Porta = Integer.Parse(m.Groups(5).Value) * 256 + Integer.Parse(m.Groups(6).Value)
        ElseIf Comando("EPSV") = 229 Then
            Dim m As Match = Regex.Match(UltimaRisposta, "\|\|\|(\d+)\|")
            If Not m.Success Then Throw New IOException(UltimaRisposta)
            Porta = Integer.Parse(m.Groups(1).Value)
        Else
            Throw New IOException(UltimaRisposta)
        End If
        ' The address of the control connection is used instead of the announced one, which
        ' servers behind NAT often get wrong.
        Dim Indirizzo As IPAddress = CType(Controllo.Client.RemoteEndPoint, IPEndPoint).Address
        Return Connetti(Indirizzo.ToString, Porta)
    End Function

    ''' <summary>
    ''' Makes Percorso the current remote folder. With Crea, missing folders are made on the way;
    ''' without it the result tells whether the folder exists.
    ''' </summary>
    Private Function VaiA(ByVal Percorso As String, ByVal Crea As Boolean) As Boolean
        If Not Connesso Then Return False
        If Percorso Is Nothing Then Percorso = String.Empty
        If Comando("CWD " & If(Percorso.StartsWith("/"), "/", CartellaIniziale)) <> 250 Then Return False
        For Each Parte As String In Percorso.Split(New Char() {"/"c, "\"c}, StringSplitOptions.RemoveEmptyEntries)
            If Comando("CWD " & Parte) <> 250 Then
                If Not Crea Then Return False
                Comando("MKD " & Parte)
                If Comando("CWD " & Parte) <> 250 Then Return False
            End If
        Next
        Return True
    End Function

    ''' <summary>Stores a local file in the current remote folder under NomeRemoto.</summary>
    Private Function InviaFile(ByVal FileLocale As String, ByVal NomeRemoto As String) As Boolean
        Using Sorgente As New FileStream(FileLocale, FileMode.Open, FileAccess.Read, FileShare.ReadWrite)
            Using Dati As TcpClient = ApriDati()
                Dim Codice As Integer = Comando("STOR " & NomeRemoto)
                If Codice <> 150 AndAlso Codice <> 125 Then Return False
                Using Uscita As NetworkStream = Dati.GetStream()
                    Sorgente.CopyTo(Uscita)
                End Using
            End Using
        End Using
        Dim Fine As Integer = Risposta()
        Return Fine = 226 OrElse Fine = 250
    End Function

    ''' <summary>Folder operations on the FTP server opened by ApriFtp.</summary>
    Public Class FtpDirectoryClass

        Private ReadOnly Ftp As GestioneWeb

        Friend Sub New(ByVal Ftp As GestioneWeb)
            Me.Ftp = Ftp
        End Sub

        Public Function TestaEsistenza(ByVal PercorsoRemoto As String) As Boolean
            Try
                Return Ftp.VaiA(PercorsoRemoto, False)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>Creates the remote folder and any missing parent.</summary>
        Public Function Create(ByVal PercorsoRemoto As String) As Boolean
            Try
                Return Ftp.VaiA(PercorsoRemoto, True)
            Catch ex As Exception
                Return False
            End Try
        End Function

        ''' <summary>
        ''' The first of Nome, Nome_1, Nome_2... that is not yet a folder inside PercorsoBase.
        ''' Only the name is returned, not the whole path.
        ''' </summary>
        Public Function FindFreePath(ByVal PercorsoBase As String, ByVal Nome As String) As String
            Dim Candidato As String = Nome
            Dim i As Integer = 0
            While TestaEsistenza(PercorsoBase.TrimEnd("/"c) & "/" & Candidato)
                i += 1
                Candidato = Nome & "_" & i
            End While
            Return Candidato
        End Function

        ''' <summary>
        ''' Sends the files of CartellaLocale matching Filtro (e.g. "*.xml") into CartellaRemota,
        ''' creating it if missing and replacing files of the same name. With Sottocartelle each
        ''' subfolder goes, the same way, into a remote subfolder of the same name. True when
        ''' every file was sent; it stops at the first failure.
        ''' </summary>
        Public Function Upload(ByVal CartellaLocale As String, ByVal CartellaRemota As String, Optional ByVal Filtro As String = "*", Optional ByVal Sottocartelle As Boolean = False) As Boolean
            Try
                If Not Ftp.Connesso OrElse Not IO.Directory.Exists(CartellaLocale) Then Return False
                If Not Ftp.VaiA(CartellaRemota, True) Then Return False
                For Each FileLocale As String In IO.Directory.GetFiles(CartellaLocale, Filtro)
                    If Not Ftp.InviaFile(FileLocale, IO.Path.GetFileName(FileLocale)) Then Return False
                Next
                If Sottocartelle Then
                    For Each Cartella As String In IO.Directory.GetDirectories(CartellaLocale)
                        If Not Upload(Cartella, CartellaRemota.TrimEnd("/"c) & "/" & IO.Path.GetFileName(Cartella), Filtro, True) Then Return False
                    Next
                End If
                Return True
            Catch ex As Exception
                Return False
            End Try
        End Function

    End Class

End Class
