Imports System.Globalization
Imports System.Text

Public Class FormattaStringhe

    ''' <summary>
    ''' The rightmost Lunghezza characters; the whole text when it is shorter, "" for Nothing
    ''' or a length below 1.
    ''' </summary>
    Public Function Stringa_Destra(ByVal Testo As String, ByVal Lunghezza As Integer) As String
        If String.IsNullOrEmpty(Testo) OrElse Lunghezza <= 0 Then Return String.Empty
        If Lunghezza >= Testo.Length Then Return Testo
        Return Testo.Substring(Testo.Length - Lunghezza)
    End Function

    ''' <summary>
    ''' Testo repeated Volte times ("" when Volte is below 1).
    ''' </summary>
    Public Function String_Repeat(ByVal Testo As String, ByVal Volte As Integer) As String
        If String.IsNullOrEmpty(Testo) OrElse Volte <= 0 Then Return String.Empty
        Return New StringBuilder(Testo.Length * Volte).Insert(0, Testo, Volte).ToString
    End Function

    ''' <summary>
    ''' An e-mail address as a name usable for a local or FTP folder: lower case, "@" becomes
    ''' "_at_" and every character other than a-z, 0-9, ".", "-" and "_" becomes "_".
    ''' For example Mario.Rossi@Example.com gives mario.rossi_at_example.com.
    ''' </summary>
    Public Function Mail_to_String(ByVal Mail As String) As String
        If String.IsNullOrEmpty(Mail) Then Return String.Empty
        Dim sb As New StringBuilder
        For Each c As Char In Mail.Trim.ToLowerInvariant
            If c = "@"c Then
                sb.Append("_at_")
            ElseIf (c >= "a"c AndAlso c <= "z"c) OrElse (c >= "0"c AndAlso c <= "9"c) OrElse c = "."c OrElse c = "-"c OrElse c = "_"c Then
                sb.Append(c)
            Else
                sb.Append("_"c)
            End If
        Next
        Return sb.ToString
    End Function

    ''' <summary>
    ''' Reads a date as the web site writes it (year-month-day as "yyyy-MM-dd", optionally
    ''' followed by the time, or "yyyyMMdd"), also accepting day/month/year and any other form
    ''' the invariant or current culture can parse. Empty, "0000-00-00" or unreadable text gives
    ''' Nothing (Date.MinValue).
    ''' </summary>
    Public Function StringaWeb_Data(ByVal Testo As String) As Date
        If String.IsNullOrEmpty(Testo) Then Return Nothing
        Testo = Testo.Trim
        Dim Formati() As String = {"yyyy-MM-dd HH:mm:ss", "yyyy-MM-dd HH:mm", "yyyy-MM-dd", "yyyy-MM-ddTHH:mm:ss", "yyyy/MM/dd", "yyyyMMdd",
                                   "dd/MM/yyyy HH:mm:ss", "dd/MM/yyyy", "dd-MM-yyyy", "dd.MM.yyyy", "d/M/yyyy"}
        Dim Risultato As Date
        If Date.TryParseExact(Testo, Formati, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, Risultato) Then Return Risultato
        If Date.TryParse(Testo, CultureInfo.InvariantCulture, DateTimeStyles.AllowWhiteSpaces, Risultato) Then Return Risultato
        If Date.TryParse(Testo, CultureInfo.CurrentCulture, DateTimeStyles.AllowWhiteSpaces, Risultato) Then Return Risultato
        Return Nothing
    End Function

End Class
