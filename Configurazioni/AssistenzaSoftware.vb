Imports FunzioniComuni
Imports System.Management


''' <summary>
''' Rappresenta un controllo dell'utente sulla presenza di un contratto di assistenza tramite dati salvati nel registro.
''' Il controllo tramite la data avviene anche per evitare che retrodatando la data di sistema si possa bypassare il controllo continuando ad usare il software 
''' con un aggiornamento software anche se scaduto
''' </summary>
''' <remarks></remarks>
Public Class AssistenzaSoftware

    ''' <summary>
    ''' Backing field for ConfigurazioniSoftware. CheckHasAssistenza reads everything through it
    ''' inside a With block and also hands it to GestioneLicenza, so it must be set before any check
    ''' runs.
    ''' </summary>
    Dim _ConfigurazioniSoftware As ConfigurazioniSoftware

    ''' <summary>
    ''' Converts between dates and the encoded control strings that are stored in the license and
    ''' trial data. CheckHasAssistenza gives it the current configuration before it is used.
    ''' </summary>
    Private ReadOnly GestioneLicenza As New Licenza
    Private ReadOnly FunzioniStringhe As New FormattaStringhe
    Private ReadOnly FunzioniFiles As New GestioneFiles

    ''' <summary>
    ''' Set to True only inside CheckHasAssistenza, when the fi.txt marker holds "td" after a parsed
    ''' server reply. Nothing in this class sets it back to False.
    ''' </summary>
    Private _HasCompleteSetupTest As Boolean

    ''' <summary>
    ''' Memorizza il cliente corrente
    ''' </summary>
    ''' <value>Cliente Corrente</value>
    ''' <returns>Cliente globale dell'utente Windows corrente per il software in uso</returns>
    ''' <remarks></remarks>
    Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
        Get
            Return _ConfigurazioniSoftware
        End Get
        Set(ByVal value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = value
        End Set
    End Property

    Public Property HasCompleteSetupTest() As Boolean
        Get
            Return _HasCompleteSetupTest
        End Get
        Set(value As Boolean)
            _HasCompleteSetupTest = value
        End Set
    End Property

    ''' <summary>
    ''' Returns True without any check when the user has no mail. Otherwise it uses the stored
    ''' DataUltimoTestAssistenza string to decide whether an online check is due. When one is due,
    ''' it sends the mail and hardware serials to the server, parses the month-year expiry, shows
    ''' staged renewal warnings and saves a new check string. It returns False when the download
    ''' fails, when the server reports an unknown user or software, or when the contract has
    ''' expired.
    ''' </summary>
    Public Function CheckHasAssistenza() As Boolean
        Dim HasAssistenza As Boolean = True


        Dim AnnoP, MeseScadenza, AnnoScadenza, GiorniLimite As Integer
        Dim DataLimite As DateTime
        Dim msgResult As String
        Dim hasError As Boolean


        With ConfigurazioniSoftware

            ' When fi.txt exists and its lowercased text is "td", hasError is set, so the online
            ' check runs whatever the stored date says.
            If FunzioniFiles.File.TestaEsistenza($"{.MainDirectory}\fi.txt") AndAlso IO.File.ReadAllText($"{.MainDirectory}\fi.txt").ToLower = "td" Then

                hasError = True

            End If

            ' With an empty mail the result is True even if the marker file is present.
            If .CurrentUser.Mail.Length = 0 Then

                Return True

            Else

                GestioneLicenza.ConfigurazioniSoftware = ConfigurazioniSoftware

                Dim GiorniTolleranza As Integer = 0
                Dim SecondiCorrezione As Double = -10

                ' The interval cast from 0 is DateInterval.Year, so the default DataLimite is
                ' today minus ten years. With AnnoP at 300 that lands in Case Else with far more
                ' than 40 days elapsed, so a first run with no stored string always checks online.
                DataLimite = DateAdd(CType(GiorniTolleranza, DateInterval), SecondiCorrezione, Now.Date)
                AnnoP = 300
                GiorniLimite = 300

                If .CurrentUser.License.DataUltimoTestAssistenza.Length > 0 Then
                    ' The stored string is the date control string followed by three digits of
                    ' days-to-expiry and three digits of GiorniLimite, exactly as written before
                    ' License.Write below.
                    DataLimite = GestioneLicenza.ControlStringToData(.CurrentUser.License.DataUltimoTestAssistenza, Licenza.TipoCampoControl.DataControlloAssistenza)

                    Try
                        ' Reads the first three of the last six characters, which is the
                        ' days-to-expiry saved last time. For example, a string ending in "045120"
                        ' gives AnnoP 45. Unparsable text becomes 0, which forces a check.
                        AnnoP = Integer.Parse(FunzioniStringhe.Stringa_Destra(.CurrentUser.License.DataUltimoTestAssistenza, 6).Substring(0, 3))
                    Catch ex As Exception
                        AnnoP = 0
                    End Try
                    If AnnoP < 0 Then AnnoP = 0
                    ' Reads the last three characters, so "045120" gives GiorniLimite 120. There
                    ' is no Try here, so non-numeric text throws out of the method.
                    GiorniLimite = Integer.Parse(FunzioniStringhe.Stringa_Destra(.CurrentUser.License.DataUltimoTestAssistenza, 3))
                End If
                ' A stored check date later than now, as after moving the system clock back,
                ' zeroes AnnoP and forces the online check.
                If DataLimite > Now Then

                    AnnoP = 0

                End If

                ' The days-to-expiry saved last time choose how many days may pass since the last
                ' check before a recheck. Below 10 the check is always done; below 30 after 5
                ' days; below 60 after 10; below 120 after 20; otherwise after 40. Example: AnnoP
                ' 45 with a last check 12 days ago gives 12 > 10, so a check is done.
                Select Case AnnoP
                    Case Is < 10
                        'se non è mai scaduto
                        hasError = True

                    Case Is < 30
                        '5 giorni di tolleranza dopo aver scadenza mensile
                        If DateDiff(DateInterval.Day, DataLimite, Now) > 5 Then

                            hasError = True

                        End If

                    Case Is < 60
                        'inserire i giorni di tolleranza per evitare conflitti con la data immessa dall'utente dopo aver scadenza semestrale
                        If DateDiff(DateInterval.Day, DataLimite, Now) > 10 Then

                            hasError = True

                        End If

                    Case Is < 120
                        'inserire i giorni di tolleranza per evitare conflitti con la data immessa dall'utente dopo aver scadenza annuale
                        If DateDiff(DateInterval.Day, DataLimite, Now) > 20 Then

                            hasError = True

                        End If

                    Case Else
                        'inserire i giorni di tolleranza per evitare conflitti con la data immessa dall'utente dopo aver scadenza annuale
                        If DateDiff(DateInterval.Day, DataLimite, Now) > 40 Then

                            hasError = True

                        End If

                End Select

                ' Without hasError, nothing is downloaded or saved and the method returns True.
                If hasError Then

                    Dim CheckWatchDog As Boolean = True
                    Dim elencoSN As List(Of String)
                    Dim sNomePC As String

                    'Leggiamo i serial number della scheda madre e dei dischi
                    elencoSN = Me.GetSerialNumbers()
                    ' Only the mb= and hd= entries that carry a value beyond their prefix are
                    ' appended to the query. The user= entry from GetSerialNumbers is not sent.
                    sNomePC = "http://shop.example/verificaassistenza.php?user=" & .CurrentUser.Mail.ToLower()
                    For Each Sx In elencoSN
                        If Sx.StartsWith("mb=") Then
                            If Sx.Length > 3 Then
                                sNomePC &= "&" & Sx
                            End If
                        ElseIf Sx.StartsWith("hd=") Then
                            If Sx.Length > 3 Then
                                sNomePC &= "&" & Sx
                            End If
                        End If
                    Next

                    Dim Scaricato As New WEBhtml(sNomePC & "&software=" & .Constants.Application.NomeSoftware & "&release=" & .Constants.Application.Release)

                    ' Spins on the calling thread until the download reports ready; there is no
                    ' timeout.
                    Do Until Scaricato.IsReady
                    Loop
                    If IsNothing(Scaricato.Exception) Then
                        msgResult = Scaricato.GetHtml.Trim()
                    Else

                        ' Any download exception returns False and leaves the stored check string
                        ' unchanged.
                        CheckHasAssistenza = False
                        Exit Function

                    End If

                    ' Drops a leading software name plus the two characters after it, so only the
                    ' payload is compared and split.
                    If msgResult.StartsWith(.Constants.Application.NomeSoftware) Then msgResult = msgResult.Substring(.Constants.Application.NomeSoftware.Length + 2)

                    If msgResult = "NO SOFTWARE" OrElse msgResult = "NO USER" Then

                        ' The marker is overwritten with "OK" and then deleted, so the next call
                        ' is not forced into a check by it.
                        If FunzioniFiles.File.TestaEsistenza(.MainDirectory & "\fi.txt") Then
                            IO.File.WriteAllText(.MainDirectory & "\fi.txt", "OK")
                            FunzioniFiles.File.Delete(.MainDirectory & "\fi.txt")
                        End If

                        'Return False in caso di utente non registrato
                        CheckHasAssistenza = False
                        Exit Function

                    Else
                        ' CheckWatchDog is always True here, so only an empty reply skips parsing.
                        ' That path returns True and saves nothing.
                        If CheckWatchDog AndAlso msgResult.Length > 0 Then

                            Dim Testato As Integer = 0
                            ' The reply is expected as "month-year" with an optional third part.
                            ' For example, "6-2030" gives MeseScadenza 6 and AnnoScadenza 2030.
                            ' Non-numeric parts throw.
                            For Each Stringa As String In msgResult.Split("-"c)
                                Select Case Testato
                                    Case 0
                                        MeseScadenza = Integer.Parse(Stringa)
                                    Case 1
                                        AnnoScadenza = Integer.Parse(Stringa)
                                    Case 2
                                        If Stringa.ToUpper.StartsWith("REDIRECT") Then
                                            ' Substring(9) skips "REDIRECT" and one following
                                            ' character. The address is opened only if it is an
                                            ' absolute http or https URI.
                                            Dim IndirizzoRedirect As String = msgResult.Split("-"c)(2).Substring(9)
                                            Dim UriRedirect As Uri = Nothing
                                            If Uri.TryCreate(IndirizzoRedirect, UriKind.Absolute, UriRedirect) AndAlso
                                               (UriRedirect.Scheme = Uri.UriSchemeHttp OrElse UriRedirect.Scheme = Uri.UriSchemeHttps) Then
                                                Process.Start(IndirizzoRedirect)
                                            End If
                                        End If
                                End Select
                                Testato += 1
                            Next

                            ' The expiry is the last day of the replied month, so 6-2030 gives 30
                            ' June 2030. A month outside 1 to 12 throws.
                            Dim ScadenzaContratto As New Date(AnnoScadenza, MeseScadenza, Date.DaysInMonth(AnnoScadenza, MeseScadenza), New System.Globalization.GregorianCalendar)
                            Dim GiorniAllaScadenza As Integer = CInt(DateDiff(DateInterval.Day, Now, ScadenzaContratto))

                            ' A past expiry is saved as 0 days and makes the method return False.
                            If GiorniAllaScadenza < 0 Then
                                GiorniAllaScadenza = 0

                                HasAssistenza = False
                            Else
                                ' With more than 120 days left, GiorniLimite goes back to 300 so
                                ' the warning stages start over.
                                If GiorniAllaScadenza > 120 Then
                                    GiorniLimite = 300
                                Else
                                    Dim sDomanda As String = "Il tuo contratto di manutenzione scadrà fra " & GiorniAllaScadenza.ToString & " giorni." & Environment.NewLine & Environment.NewLine &
                                                            "Per poter continuare a ricevere gratuitamente gli aggiornamenti di " & .Constants.Application.NomeSoftware & " e il supporto via email, devi rinnovare il contratto di manutenzione e supporto." & Environment.NewLine & Environment.NewLine &
                                                            "Vuoi collegarti ora al sito per il rinnovo o per maggiori informazioni?"

                                    Dim AttivaSegnalazione As Boolean = False

                                    ' GiorniLimite holds the day count at the last warning.
                                    ' Example: with 300 and 75 days left, Case > 90 warns and
                                    ' stores 75. At 70 left, Case > 60 stays silent because 70 >
                                    ' 60. At 55 left it warns and stores 55, and the next warning
                                    ' comes at 30 or fewer. Once GiorniLimite is 30 or less, any
                                    ' check with fewer days than last time warns again.
                                    Select Case GiorniLimite
                                        Case Is > 90
                                            'inizio segnalazione 90 giorni prima
                                            If GiorniAllaScadenza <= 90 Then
                                                GiorniLimite = GiorniAllaScadenza

                                                AttivaSegnalazione = True
                                            End If

                                        Case Is > 60
                                            'inizio segnalazione 60 giorni prima
                                            If GiorniAllaScadenza <= 60 Then
                                                GiorniLimite = GiorniAllaScadenza

                                                AttivaSegnalazione = True

                                            End If

                                        Case Is > 30
                                            'inizio segnalazione 30 giorni prima
                                            If GiorniAllaScadenza <= 30 Then
                                                GiorniLimite = GiorniAllaScadenza

                                                AttivaSegnalazione = True

                                            End If

                                        Case Is > GiorniAllaScadenza
                                            'Controllo limite programma finito
                                            GiorniLimite = GiorniAllaScadenza

                                            AttivaSegnalazione = True

                                    End Select

                                    If AttivaSegnalazione Then
                                        If Windows.Forms.MessageBox.Show(sDomanda, .DescrizioniInLingua(.Constants.Messages.Attenzione), Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question, Windows.Forms.MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                                            Process.Start(.GetSoftwareRequestsPage(GestioneLicenza, RequestTypeEnum.RinnovoAssistenza))
                                        End If
                                    End If
                                End If
                            End If

                            ' The marker is read again after the server reply, and this is the
                            ' only place that sets HasCompleteSetupTest.
                            If FunzioniFiles.File.TestaEsistenza($"{.MainDirectory}\fi.txt") AndAlso IO.File.ReadAllText($"{.MainDirectory}\fi.txt").ToLower = "td" Then
                                HasCompleteSetupTest = True

                                If Not HasAssistenza Then

                                    'sposto avanti di 1 minuto la data installazione trial cosi al prossimo watchdog siamo sicuri 
                                    'di perdere il contatore del trial e mostrare il messaggio di inattivita
                                    .CurrentUser.Trial.DataInstallazione = GestioneLicenza.DataToControlString(DateAdd(DateInterval.Minute, 1, GestioneLicenza.ControlStringToData(.CurrentUser.Trial.DataInstallazione, Licenza.TipoCampoControl.DataAttivazione)), Licenza.TipoCampoControl.DataAttivazione)
                                    ' The trial installation date, decoded, moved one minute later
                                    ' and re-encoded, is persisted before the expired-contract
                                    ' message is shown.
                                    .CurrentUser.Trial.Write()

                                    Dim Msg As String = "Hai Scaricato un Aggiornamento ma NON hai più Diritto al Contratto di Manutenzione!" & Environment.NewLine &
                                                        "Per Utilizzare Nuovamente il Software Devi Rinnovare il Contratto!!!" & Environment.NewLine & Environment.NewLine &
                                                        "Vuoi collegarti ora al sito per il rinnovo o per maggiori informazioni?"

                                    If Windows.Forms.MessageBox.Show(Msg, Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.Messages.Attenzione), Windows.Forms.MessageBoxButtons.YesNo, Windows.Forms.MessageBoxIcon.Question, Windows.Forms.MessageBoxDefaultButton.Button1) = Windows.Forms.DialogResult.Yes Then
                                        'Collegamento al sito ed alla pagina per il rinnovo
                                        System.Diagnostics.Process.Start(.GetSoftwareRequestsPage(GestioneLicenza, RequestTypeEnum.RinnovoAssistenza))
                                    End If

                                Else
                                    'se lo scaricamento ha avuto successo, allora test effettuato con esito positivo
                                    IO.File.WriteAllText($"{.MainDirectory}\fi.txt", "OK")
                                    FunzioniFiles.File.Delete($"{.MainDirectory}\fi.txt")

                                End If

                            End If

                            'Comunque salvare la data di controllo

                            .CurrentUser.License.DataUltimoTestAssistenza = GestioneLicenza.DataToControlString(Now.Date, Licenza.TipoCampoControl.DataControlloAssistenza) & GiorniAllaScadenza.ToString.PadLeft(3, "0"c) & GiorniLimite.ToString.PadLeft(3, "0"c)

                            ' The saved string is today's control string plus days-to-expiry and
                            ' GiorniLimite, each padded to three digits. For example, 45 and 120
                            ' give "045120". A value above 999 would add a digit and shift what
                            ' the next call reads.
                            .CurrentUser.License.Write()

                        End If

                    End If

                End If

            End If

        End With

        Return HasAssistenza

    End Function

    ''' <summary>
    ''' Returns three strings in the order user=, mb=, hd=. user= holds every serial found, mb= the
    ''' baseboard serials and hd= the disk serials, each trimmed with "&amp;" replaced by "%26". A
    ''' failing query leaves its prefix bare, and a failure outside the inner Try blocks returns an
    ''' empty list.
    ''' </summary>
    Private Function GetSerialNumbers() As List(Of String)

        Dim myCodice As New List(Of String)
        Dim sUrl, sMb, sHd As String

        ' for HD serial...
        Dim disks As ManagementObjectSearcher
        Dim mo As ManagementObject

        Try
            'Leggiamo i serial number
            disks = New ManagementObjectSearcher("SELECT * FROM Win32_BaseBoard")
            sUrl = "user="
            sMb = "mb="
            Try
                For Each mo In disks.Get
                    ' A baseboard whose SerialNumber is Nothing throws here. The inner Catch then
                    ' ends the loop, keeping whatever was appended so far.
                    sMb &= mo("SerialNumber").ToString.Trim.Replace("&", "%26")
                    sUrl &= mo("SerialNumber").ToString.Trim.Replace("&", "%26")
                Next
            Catch ex As Exception
            End Try


            disks = New ManagementObjectSearcher("root\CIMV2", "SELECT * FROM Win32_DiskDrive")
            sHd = "hd="
            Try
                For Each drive As ManagementObject In disks.Get
                    ' Disks without a serial are skipped, unlike baseboards.
                    If drive("SerialNumber") IsNot Nothing Then
                        sHd &= drive("SerialNumber").ToString.Trim.Replace("&", "%26")
                        sUrl &= drive("SerialNumber").ToString.Trim.Replace("&", "%26")
                    End If
                Next
            Catch myE As Exception
            End Try

            ' The fixed order lets CheckHasAssistenza pick entries by their prefix.
            myCodice.Add(sUrl)
            myCodice.Add(sMb)
            myCodice.Add(sHd)

        Catch err As Exception
        End Try

        Return myCodice

    End Function

End Class
