' Stand-in for the program maker's web sites, listening on this machine only (127.0.0.1).
' It works as the HTTP proxy the program is pointed at (http_proxy=http://127.0.0.1:PORT, which
' Mono's WebRequest honours): every request, for any host, is answered here by its path.
'   /getrelease.php?software=NAME   the latest release of NAME, from release.txt (plain text)
'   /verificaassistenza.php         always "NO USER": the licence server refuses
'   any other path                  a small HTML page, status 200 (home, update, request, help pages)
' CONNECT (https through the proxy) is refused with 501: nothing is forwarded anywhere.

Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Text
Imports System.Threading

Module Programma

    Private Const PortaPredefinita As Integer = 8080
    Private Const MassimoIntestazioni As Integer = 65536
    Private ReadOnly Latin1 As Encoding = Encoding.GetEncoding(28591)
    Private ReadOnly Utf8 As New UTF8Encoding(False)
    Private FileRelease As String = String.Empty

    ''' <summary>Arguments: [port] [release data file]. Port 8080 and release.txt by default.</summary>
    Function Main(ByVal args() As String) As Integer
        Dim Porta As Integer = PortaPredefinita
        If args.Length > 0 AndAlso Not (Integer.TryParse(args(0), Porta) AndAlso Porta > 0 AndAlso Porta < 65536) Then
            Console.Error.WriteLine("Usage: mono SitoWeb.exe [port] [release file]   (port 1-65535, default 8080)")
            Return 2
        End If
        FileRelease = If(args.Length > 1, Path.GetFullPath(args(1)), TrovaFileRelease())

        Dim Ascoltatore As New TcpListener(IPAddress.Loopback, Porta)
        Try
            Ascoltatore.Start()
        Catch ex As SocketException
            Console.Error.WriteLine("Cannot listen on 127.0.0.1:" & Porta & ": " & ex.Message)
            Return 1
        End Try
        Console.WriteLine("Web site stand-in (proxy) on http://127.0.0.1:" & Porta & "/   releases from " & FileRelease)
        Console.WriteLine("Point the program at it with: export http_proxy=http://127.0.0.1:" & Porta)
        Do
            Dim Cliente As TcpClient = Ascoltatore.AcceptTcpClient()
            ThreadPool.QueueUserWorkItem(AddressOf Servi, Cliente)
        Loop
    End Function

    ''' <summary>
    ''' The project folder's release.txt when the exe runs from bin/Debug (so edits count without
    ''' a rebuild), otherwise the copy beside the exe.
    ''' </summary>
    Private Function TrovaFileRelease() As String
        Dim Base As String = AppDomain.CurrentDomain.BaseDirectory
        Dim NelProgetto As String = Path.GetFullPath(Path.Combine(Base, "..", "..", "release.txt"))
        If File.Exists(NelProgetto) Then Return NelProgetto
        Return Path.Combine(Base, "release.txt")
    End Function

    Private Sub Servi(ByVal Stato As Object)
        Dim Cliente As TcpClient = CType(Stato, TcpClient)
        Try
            Using Cliente
                Cliente.ReceiveTimeout = 10000
                Cliente.SendTimeout = 10000
                Dim Flusso As NetworkStream = Cliente.GetStream()
                Dim Resto As Integer = 0
                Dim Intestazioni As String = LeggiIntestazioni(Flusso, Resto)
                If Intestazioni Is Nothing Then Return
                Dim Righe() As String = Intestazioni.Split(New String() {vbCrLf}, StringSplitOptions.None)
                Dim Parti() As String = Righe(0).Split(" "c)
                If Parti.Length < 2 Then
                    Rispondi(Flusso, "GET", 400, "text/plain", "Bad request")
                    Return
                End If
                Dim Metodo As String = Parti(0).ToUpperInvariant()
                Dim Destinazione As String = Parti(1)

                Dim Host As String = String.Empty
                Dim Lunghezza As Long = 0
                For i As Integer = 1 To Righe.Length - 1
                    Dim p As Integer = Righe(i).IndexOf(":"c)
                    If p <= 0 Then Continue For
                    Dim Nome As String = Righe(i).Substring(0, p).Trim().ToLowerInvariant()
                    Dim Valore As String = Righe(i).Substring(p + 1).Trim()
                    If Nome = "host" Then Host = Valore
                    If Nome = "content-length" Then Long.TryParse(Valore, Lunghezza)
                Next
                ' A request body (none expected) is read and dropped, so closing does not reset
                ' the connection before the client has the answer.
                Scarta(Flusso, Lunghezza - Resto)

                If Metodo = "CONNECT" Then
                    Registra(Metodo, Destinazione, 501)
                    Rispondi(Flusso, Metodo, 501, "text/plain", "This stand-in serves plain http only; https (CONNECT) is not served.")
                    Return
                End If

                Dim Percorso As String
                Dim Query As String = String.Empty
                Dim Assoluto As Uri = Nothing
                If Uri.TryCreate(Destinazione, UriKind.Absolute, Assoluto) AndAlso (Assoluto.Scheme = Uri.UriSchemeHttp OrElse Assoluto.Scheme = Uri.UriSchemeHttps) Then
                    ' Proxy form: the absolute URL of the maker's site.
                    Host = Assoluto.Host
                    Percorso = Assoluto.AbsolutePath
                    Query = Assoluto.Query.TrimStart("?"c)
                Else
                    ' Origin form (asked directly): the host comes from the Host header.
                    Dim q As Integer = Destinazione.IndexOf("?"c)
                    Percorso = If(q >= 0, Destinazione.Substring(0, q), Destinazione)
                    If q >= 0 Then Query = Destinazione.Substring(q + 1)
                End If
                Dim Parametri As Dictionary(Of String, String) = LeggiQuery(Query)

                Dim Stato_ As Integer
                Dim Tipo As String
                Dim Corpo As String
                Select Case Percorso.ToLowerInvariant()
                    Case "/getrelease.php"
                        Dim Software As String = String.Empty
                        Parametri.TryGetValue("software", Software)
                        Dim Release As String = CercaRelease(Software)
                        Tipo = "text/plain"
                        If Release Is Nothing Then
                            Stato_ = 404
                            Corpo = "NO SOFTWARE"
                        Else
                            Stato_ = 200
                            Corpo = Release
                        End If
                    Case "/verificaassistenza.php"
                        ' The licence server stand-in always refuses.
                        Stato_ = 200
                        Tipo = "text/plain"
                        Corpo = "NO USER"
                    Case Else
                        Stato_ = 200
                        Tipo = "text/html"
                        Corpo = Pagina(Host, Percorso)
                End Select
                Registra(Metodo, Destinazione, Stato_)
                Rispondi(Flusso, Metodo, Stato_, Tipo, Corpo)
            End Using
        Catch ex As Exception
            Console.Error.WriteLine(Now.ToString("HH:mm:ss") & " connection error: " & ex.Message)
        End Try
    End Sub

    ''' <summary>Reads up to the blank line; Resto is how many body bytes came along already.</summary>
    Private Function LeggiIntestazioni(ByVal Flusso As NetworkStream, ByRef Resto As Integer) As String
        Dim Dati As New MemoryStream()
        Dim Buffer(4095) As Byte
        Do
            Dim Letti As Integer = Flusso.Read(Buffer, 0, Buffer.Length)
            If Letti <= 0 Then Return Nothing
            Dati.Write(Buffer, 0, Letti)
            Dim Testo As String = Latin1.GetString(Dati.GetBuffer(), 0, CInt(Dati.Length))
            Dim Fine As Integer = Testo.IndexOf(vbCrLf & vbCrLf, StringComparison.Ordinal)
            If Fine >= 0 Then
                Resto = Testo.Length - (Fine + 4)
                Return Testo.Substring(0, Fine)
            End If
            If Dati.Length > MassimoIntestazioni Then Return Nothing
        Loop
    End Function

    Private Sub Scarta(ByVal Flusso As NetworkStream, ByVal Quanti As Long)
        Dim Buffer(4095) As Byte
        While Quanti > 0
            Dim Letti As Integer = Flusso.Read(Buffer, 0, CInt(Math.Min(Buffer.Length, Quanti)))
            If Letti <= 0 Then Exit While
            Quanti -= Letti
        End While
    End Sub

    Private Function LeggiQuery(ByVal Query As String) As Dictionary(Of String, String)
        Dim Parametri As New Dictionary(Of String, String)(StringComparer.OrdinalIgnoreCase)
        For Each Coppia As String In Query.Split("&"c)
            If Coppia.Length = 0 Then Continue For
            Dim p As Integer = Coppia.IndexOf("="c)
            Dim Nome As String = Decodifica(If(p >= 0, Coppia.Substring(0, p), Coppia))
            Dim Valore As String = If(p >= 0, Decodifica(Coppia.Substring(p + 1)), String.Empty)
            If Not Parametri.ContainsKey(Nome) Then Parametri(Nome) = Valore
        Next
        Return Parametri
    End Function

    Private Function Decodifica(ByVal Testo As String) As String
        Try
            Return Uri.UnescapeDataString(Testo.Replace("+", " "))
        Catch ex As Exception
            Return Testo
        End Try
    End Function

    ''' <summary>The release listed for Software in the data file (read at every request), or Nothing.</summary>
    Private Function CercaRelease(ByVal Software As String) As String
        If String.IsNullOrEmpty(Software) OrElse Not File.Exists(FileRelease) Then Return Nothing
        For Each Riga As String In File.ReadAllLines(FileRelease)
            Dim r As String = Riga.Trim()
            If r.Length = 0 OrElse r.StartsWith("#") Then Continue For
            Dim p As Integer = r.IndexOf("="c)
            If p <= 0 Then Continue For
            If String.Equals(r.Substring(0, p).Trim(), Software.Trim(), StringComparison.OrdinalIgnoreCase) Then
                Return r.Substring(p + 1).Trim()
            End If
        Next
        Return Nothing
    End Function

    ''' <summary>A small page named after what the path looks like.</summary>
    Private Function Pagina(ByVal Host As String, ByVal Percorso As String) As String
        Dim p As String = Percorso.ToLowerInvariant()
        Dim Titolo As String
        If p = "/" OrElse p.Length = 0 Then
            Titolo = "Home page"
        ElseIf p.Contains("update") OrElse p.Contains("aggiornament") Then
            Titolo = "Software update"
        ElseIf p.Contains("help-request") OrElse p.Contains("request") Then
            Titolo = "Support request"
        ElseIf p.Contains("help") Then
            Titolo = "Help"
        Else
            Titolo = "Page"
        End If
        Dim Indirizzo As String = WebUtility.HtmlEncode(Host & Percorso)
        Return "<!DOCTYPE html>" & vbLf &
               "<html><head><meta charset=""utf-8""><title>" & Titolo & "</title></head>" & vbLf &
               "<body><h1>" & Titolo & "</h1>" & vbLf &
               "<p>Local stand-in for the software maker's web site: " & Indirizzo & "</p></body></html>" & vbLf
    End Function

    Private Sub Rispondi(ByVal Flusso As NetworkStream, ByVal Metodo As String, ByVal Stato As Integer, ByVal Tipo As String, ByVal Corpo As String)
        Dim Dati() As Byte = Utf8.GetBytes(Corpo)
        Dim Testata As New StringBuilder()
        Testata.Append("HTTP/1.1 ").Append(Stato).Append(" ").Append(Motivo(Stato)).Append(vbCrLf)
        Testata.Append("Content-Type: ").Append(Tipo).Append("; charset=utf-8").Append(vbCrLf)
        Testata.Append("Content-Length: ").Append(Dati.Length).Append(vbCrLf)
        Testata.Append("Cache-Control: no-cache").Append(vbCrLf)
        Testata.Append("Connection: close").Append(vbCrLf)
        Testata.Append(vbCrLf)
        Dim Intestazione() As Byte = Latin1.GetBytes(Testata.ToString())
        Flusso.Write(Intestazione, 0, Intestazione.Length)
        If Metodo <> "HEAD" Then Flusso.Write(Dati, 0, Dati.Length)
        Flusso.Flush()
    End Sub

    Private Function Motivo(ByVal Stato As Integer) As String
        Select Case Stato
            Case 200 : Return "OK"
            Case 400 : Return "Bad Request"
            Case 404 : Return "Not Found"
            Case 501 : Return "Not Implemented"
            Case Else : Return "Status"
        End Select
    End Function

    Private Sub Registra(ByVal Metodo As String, ByVal Destinazione As String, ByVal Stato As Integer)
        Console.WriteLine(Now.ToString("HH:mm:ss") & " " & Metodo & " " & Destinazione & " -> " & Stato)
    End Sub

End Module
