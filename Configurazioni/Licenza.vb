''' <summary>
''' Decides at startup whether the current user runs licensed, in trial mode or disabled, and builds
''' an encrypted activation request. ControllaLicenza first moves older trial and license files into
''' the paths held by ConfigurazioniSoftware, reads the user's Trial and License records, then
''' starts a new trial, checks the stored registration key through TestaLicenza, or falls back to
''' TestaLicenzaTrial. Dates are kept as scrambled digit strings made by DataToControlString and
''' read back by ControlStringToData, so a value must be decoded with the same TipoCampoControl it
''' was encoded with. GeneraChiaveLicenzaTest encrypts user and date data with a fresh key and IV
''' held in fields, writes them to an XML file and returns that file's generated name.
''' ConfigurazioniSoftware must be assigned before any method is called.
''' </summary>
Public Class Licenza
  ''' <summary>
  ''' Chooses the digit layout used by DataToControlString and ControlStringToData;
  ''' DataControlloAssistenza has no branch of its own and takes the final Else layout in both.
  ''' </summary>
  Public Enum TipoCampoControl
    DataAttivazione = 1
    DataCorrente = 2
    DataRichiesta = 3
    DataControlloWeb = 4
    DataControlloAssistenza = 5
  End Enum

  ''' <summary>
  ''' Every method dereferences this without a Nothing check, so it must be set right after
  ''' construction.
  ''' </summary>
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

  Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles
  Private ReadOnly FunzioniWeb As New FunzioniComuni.GestioneWeb

  ''' <summary>
  ''' Becomes True after the first TestaLicenza call, so the online assistance check runs at most
  ''' once per instance even when TestaLicenzaTrial calls TestaLicenza a second time.
  ''' </summary>
  Private HasTestedLicenza As Boolean

  Public Sub ControllaLicenza()
    ' An old trial file replaces the current one only when a license file also exists; in both
    ' cases the old file is deleted, so this migration runs once.
    If FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.FileTrial_Old) Then
      If FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.FileLicenza) Then
        System.IO.File.Copy(Me.ConfigurazioniSoftware.FileTrial_Old, Me.ConfigurazioniSoftware.FileTrial, True)
      End If
      FunzioniFiles.File.Delete(Me.ConfigurazioniSoftware.FileTrial_Old)
    End If

    '*** License management
    If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ctebbprlut.dll") Then
      ' A trial file left in the local application data folder is adopted only if no current trial
      ' file exists, and is then deleted in either case.
      If Not FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.FileTrial) Then
        System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ctebbprlut.dll", Me.ConfigurazioniSoftware.FileTrial)
      End If
      FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\ctebbprlut.dll")
    End If
    If FunzioniFiles.File.TestaEsistenza(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\dfymrne.dll") Then
      ' Same one-time migration for the license file: copy only when missing, then always delete
      ' the source.
      If Not FunzioniFiles.File.TestaEsistenza(Me.ConfigurazioniSoftware.FileLicenza) Then
        System.IO.File.Copy(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\dfymrne.dll", Me.ConfigurazioniSoftware.FileLicenza)
      End If
      FunzioniFiles.File.Delete(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData) & "\dfymrne.dll")
    End If

    With Me.ConfigurazioniSoftware.CurrentUser
      ' Both records must be read before the decision below, which looks at HasData on the user
      ' and on the license.
      .Trial.Read(Me.ConfigurazioniSoftware)
      .License.Read(Me.ConfigurazioniSoftware)

      ' A user with no data, or with no license data, is handled as a trial user; the License
      ' branch runs only when both are present.
      If Not .HasData OrElse Not .License.HasData Then
        '*** Utilizzo della TrialMode (te la dò sempre anche se non mi hanno acquistato)
        If Not .Trial.HasData Then
          ' *** Inizializzazione Trial
          With .Trial
            ' Install and last-access times use different encoded layouts; ControlloTrial 2 is the
            ' normal state, while 1 is the blocked state checked in TestaLicenzaTrial.
            .DataInstallazione = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataAttivazione)
            .DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
            .ControlloTrial = 2
            .Write()

            ' GiorniUtilizzoResiduo and Validita are assigned after Write, starting the trial at
            ' its full configured length.
            .GiorniUtilizzoResiduo = Me.ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial
            .Validita = ControlloTrialResult.TrialMode
          End With
        Else
          ' *** Verifica della data di scadenza del trial
          TestaLicenzaTrial(.Trial)
        End If
      Else
        ' *** Prova la validità della licenza
        If .License.RegistrationKey.Length > 0 Then
          ' A non-empty stored key counts as licensed only if TestaLicenza accepts it; otherwise
          ' the trial rules decide the state.
          If TestaLicenza(.License.RegistrationKey) Then
            .Trial.Validita = ControlloTrialResult.Licensed
          Else
            TestaLicenzaTrial(.Trial)
          End If
        Else
          TestaLicenzaTrial(.Trial)
        End If
      End If
    End With
  End Sub

  ''' <summary>
  ''' Builds a 10-letter uppercase key from the user's mail and the decoded install date, then
  ''' compares it with ChiaveUtente. Each candidate code is kept only if it falls in A–Z or a–z. The
  ''' divisions produce Double values that are rounded when stored in the Integer, so results like
  ''' 68.8 become 69. Character index 0 of the mail never contributes.
  ''' </summary>
  Public Function TestaLicenza(ChiaveUtente As String) As Boolean
    Dim ChiaveCalcolata As New Text.StringBuilder()
    Dim StringaSupporto As String = String.Empty
    Dim CalcoloAscii As Integer = 0
    Dim RifBase As String = Me.ConfigurazioniSoftware.CurrentUser.Mail

    Dim Rif As Date = Me.ControlStringToData(Me.ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, TipoCampoControl.DataAttivazione)

    ' *** Parte principale 4a5a2b0
    For indice As Integer = 1 To RifBase.Length - 1 Step 2
      ' Odd positions 1, 3, 5 and so on are used; a factor (Rif.Second - indice * 2) that is zero
      ' or negative never yields a letter. Example: Second 30, indice 1, char 'a' (97) gives 97 *
      ' 28 / 4 = 679, rejected.
      CalcoloAscii = AscW(RifBase.Substring(indice, 1)) * (Rif.Second - indice * 2) / 4
      If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
        StringaSupporto = Convert.ToChar(CalcoloAscii)
        ChiaveCalcolata.Append(StringaSupporto.ToUpper())
        If ChiaveCalcolata.Length = 7 Then
          Exit For
        End If
      End If
    Next

    ' Even positions are tried only if the odd pass gave fewer than 7 letters, and this pass may
    ' also fall short, so the key can still hold fewer than 7 letters here.
    If ChiaveCalcolata.Length < 7 Then
      For indice As Integer = 2 To RifBase.Length - 1 Step 2
        CalcoloAscii = AscW(RifBase.Substring(indice, 1)) * (Rif.Second - indice * 3) / 3
        If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
          StringaSupporto = Convert.ToChar(CalcoloAscii)
          ChiaveCalcolata.Append(StringaSupporto.ToUpper())
          If ChiaveCalcolata.Length = 7 Then
            Exit For
          End If
        End If
      Next
    End If

    ' Adds at most one letter from Month times 45, 41, … 5. Example: Month 3 gives 135 and 123
    ' (both rejected), then 111 = 'o', appended as 'O'.
    For Milliseconds As Integer = 45 To 3 Step -4
      CalcoloAscii = (Rif.Month * Milliseconds)
      If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
        StringaSupporto = Convert.ToChar(CalcoloAscii)
        ChiaveCalcolata.Append(StringaSupporto.ToUpper())
        Exit For
      End If
    Next

    ' Adds at most one letter from (Year - M*3)/25 for M = 100, 160, … 1000. Example: Year 2020, M
    ' 100 gives 1720/25 = 68.8, rounded to 69 = 'E'.
    For Milliseconds As Integer = 100 To 1000 Step 60
      CalcoloAscii = (Rif.Year - Milliseconds * 3) / 25
      If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
        StringaSupporto = Convert.ToChar(CalcoloAscii)
        ChiaveCalcolata.Append(StringaSupporto.ToUpper())
        Exit For
      End If
    Next

    ' Adds at most one letter from Day * S² / 8 for S = 1, 12, 23, …. Example: Day 5, S 12 gives
    ' 720/8 = 90 = 'Z'; Day 10 yields no letter for any S.
    For Secondi As Integer = 1 To 100 Step 11
      CalcoloAscii = (Rif.Day * Secondi ^ 2) / 8
      If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
        StringaSupporto = Convert.ToChar(CalcoloAscii)
        ChiaveCalcolata.Append(StringaSupporto.ToUpper())
        Exit For
      End If
    Next
    ' At most 7 + 1 + 1 + 1 letters exist before this point, so the length never passes 10; the
    ' full scan repeats until it reaches 10, and Exit While leaves both loops at once.
    While ChiaveCalcolata.Length < 10
      For indice As Integer = 1 To RifBase.Length - 1
        ' Unlike the first pass, the character code is added to 3 * (Rif.Second - indice * 2) / 4,
        ' not multiplied by it.
        CalcoloAscii = AscW(RifBase.Substring(indice, 1)) + 3 * (Rif.Second - indice * 2) / 4
        If CalcoloAscii >= Asc("a") AndAlso CalcoloAscii <= Asc("z") OrElse CalcoloAscii >= Asc("A") AndAlso CalcoloAscii <= Asc("Z") Then
          StringaSupporto = Convert.ToChar(CalcoloAscii)
          ChiaveCalcolata.Append(StringaSupporto.ToUpper())
          If ChiaveCalcolata.Length = 10 Then
            Exit While
          End If
        End If
      Next
    End While

    ' On a mismatch, and only on this instance's first call, a reachable website and a positive
    ' assistance check store the computed key with an encoded web-check time and make the result
    ' True.
    If ChiaveCalcolata.ToString() = ChiaveUtente Then
      TestaLicenza = True
    ElseIf Not HasTestedLicenza Then
      If FunzioniWeb.WebSiteIsAvailable() Then
        If (New AssistenzaSoftware With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware}).CheckHasAssistenza() Then
          With Me.ConfigurazioniSoftware.CurrentUser
            .License.DataUltimoTest = Me.DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataControlloWeb)
            .License.RegistrationKey = ChiaveCalcolata.ToString
            .License.Write()
            ' ControlloTrial is reset in memory here; the Trial record is not written by this
            ' block.
            .Trial.ControlloTrial = 2
          End With

          TestaLicenza = True
        End If
      End If
    End If

    ' Set on every path, including a match, so later calls skip the online check.
    HasTestedLicenza = True
    Return TestaLicenza
  End Function

  ''' <summary>
  ''' Returns 1 when the trial may go on and 0 when it is blocked or expired; it also sets
  ''' CurrentUser.Trial.Validita, which is what ControllaLicenza relies on.
  ''' </summary>
  Private Function TestaLicenzaTrial(TrialObject As TrialClass) As Byte
    ' An empty key never equals the 10-letter computed key, so only the first-call online path
    ' inside TestaLicenza can make this succeed.
    If Me.ConfigurazioniSoftware.CurrentUser.Mail.Length > 0 Then
      If TestaLicenza(String.Empty) Then
        Me.ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Licensed
      End If
    End If

    If Me.ConfigurazioniSoftware.CurrentUser.Trial.Validita <> ControlloTrialResult.Licensed Then
      ' When not licensed and the install date is 150 or more days old, the trial restarts from
      ' now with ControlloTrial 0. Example: installed 1 January, reset on 31 May. The new values
      ' are written by the branches below.
      If DateAdd(DateInterval.Day, 150, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione)) <= Now.Date Then
        TrialObject.ControlloTrial = 0
        TrialObject.DataInstallazione = DataToControlString(Now(), TipoCampoControl.DataAttivazione)
      End If
    End If

    ' 1 marks a blocked trial: it shows messages 124–126 and returns 0 without changing Validita.
    If TrialObject.ControlloTrial = 1 Then
      With Me.ConfigurazioniSoftware
        MessageBox.Show(String.Format("{1}{0}{2}{0}{0}{3}", Environment.NewLine, .DescrizioniInLingua.Item(124), .DescrizioniInLingua.Item(125), .DescrizioniInLingua.Item(126)), .DescrizioniInLingua.Item(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
      End With
      Return 0
    Else
      Dim OraAttuale As Date = My.Computer.Clock.LocalTime
      ' A current time not later than the stored last access blocks the trial for good by writing
      ' ControlloTrial 1.
      If OraAttuale <= Me.ControlStringToData(TrialObject.DataUltimoAccesso, TipoCampoControl.DataCorrente) Then
        TrialObject.ControlloTrial = 1
        TrialObject.Write()
        With Me.ConfigurazioniSoftware
          MessageBox.Show(String.Format("{1}{0}{2}{0}{0}{3}", Environment.NewLine, .DescrizioniInLingua.Item(124), .DescrizioniInLingua.Item(125), .DescrizioniInLingua.Item(126)), .DescrizioniInLingua.Item(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
        End With
        Return 0
      Else
        ' Past install date plus GiorniValiditaTrial the trial is disabled, but the last access is
        ' still updated so the clock check above keeps working.
        If OraAttuale > DateAdd(DateInterval.Day, Me.ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione)) Then
          TrialObject.DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
          TrialObject.Write()

          Me.ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.Disabled
          With Me.ConfigurazioniSoftware
            MessageBox.Show(String.Format("{1}{0}{0}{2}", Environment.NewLine, .DescrizioniInLingua.Item(127), .DescrizioniInLingua.Item(126)), .DescrizioniInLingua.Item(.Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Error)
          End With
          Return 0
        Else
          TrialObject.DataUltimoAccesso = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataCorrente)
          ' Remaining days run from today to install date plus trial length. Example: 30-day trial
          ' installed 1 March, today 11 March, gives 20.
          TrialObject.GiorniUtilizzoResiduo = DateDiff(DateInterval.Day, Now.Date, DateAdd(DateInterval.Day, Me.ConfigurazioniSoftware.Constants.Application.GiorniValiditaTrial, ControlStringToData(TrialObject.DataInstallazione, TipoCampoControl.DataAttivazione)))
          TrialObject.Write()
          Me.ConfigurazioniSoftware.CurrentUser.Trial.Validita = ControlloTrialResult.TrialMode
          'Cancello eventuale file di istruzioni
          If FunzioniFiles.File.TestaEsistenza(String.Format("{0}\fi.txt", Me.ConfigurazioniSoftware.MainDirectory)) Then
            FunzioniFiles.File.Delete(String.Format("{0}\fi.txt", Me.ConfigurazioniSoftware.MainDirectory))
          End If

          Return 1
        End If
      End If
    End If
  End Function

  ''' <summary>
  ''' Adds a fixed offset to each date part and concatenates the decimal texts in an order set by
  ''' Campo. Example, DataAttivazione for 2024-03-05 14:07:09: 29, 14, 42, 29, 27, 2275 give
  ''' "29144229272275". The offsets keep every part at two digits and the year at four, so each
  ''' string has 14 characters at fixed positions.
  ''' </summary>
  Public Function DataToControlString(DataOra As Date, Campo As TipoCampoControl) As String
    Dim Risultato As String

    If Campo = TipoCampoControl.DataAttivazione Then
      Risultato = (DataOra.Second + 20).ToString() & (DataOra.Month + 11).ToString() & (DataOra.Minute + 35).ToString() & (DataOra.Day + 24).ToString() & (DataOra.Hour + 13).ToString() & (DataOra.Year + 251).ToString()
    ElseIf Campo = TipoCampoControl.DataCorrente Then
      Risultato = (DataOra.Month + 21).ToString() & (DataOra.Second + 21).ToString() & (DataOra.Hour + 34).ToString() & (DataOra.Year + 301).ToString() & (DataOra.Minute + 22).ToString() & (DataOra.Day + 20).ToString()
    ElseIf Campo = TipoCampoControl.DataControlloWeb Then
      Risultato = (DataOra.Second + 30).ToString() & (DataOra.Month + 33).ToString() & (DataOra.Year + 255).ToString() & (DataOra.Minute + 21).ToString() & (DataOra.Day + 15).ToString() & (DataOra.Hour + 14).ToString()
    ElseIf Campo = TipoCampoControl.DataRichiesta Then
      Risultato = (DataOra.Second + 33).ToString() & (DataOra.Day + 22).ToString() & (DataOra.Year + 212).ToString() & (DataOra.Hour + 15).ToString() & (DataOra.Month + 25).ToString() & (DataOra.Minute + 30).ToString()
    Else
      Risultato = (DataOra.Second + 31).ToString() & (DataOra.Day + 21).ToString() & (DataOra.Year + 200).ToString() & (DataOra.Hour + 18).ToString() & (DataOra.Month + 15).ToString() & (DataOra.Minute + 30).ToString()
    End If

    Return Risultato
  End Function

  ''' <summary>
  ''' Reverses DataToControlString by reading fixed substrings and subtracting the same offsets.
  ''' Example: "29144229272275" as DataAttivazione gives year 2275-251=2024, month 14-11=3, day
  ''' 29-24=5, hour 27-13=14, minute 42-35=7, second 29-20=9. A short or non-numeric string throws,
  ''' and so do parts outside valid date ranges.
  ''' </summary>
  Public Function ControlStringToData(ControlString As String, Campo As TipoCampoControl) As Date
    If Campo = TipoCampoControl.DataAttivazione Then
      Return New Date(Integer.Parse(ControlString.Substring(10, 4)) - 251, Integer.Parse(ControlString.Substring(2, 2)) - 11, Integer.Parse(ControlString.Substring(6, 2)) - 24, Integer.Parse(ControlString.Substring(8, 2)) - 13, Integer.Parse(ControlString.Substring(4, 2)) - 35, Integer.Parse(ControlString.Substring(0, 2)) - 20, New Globalization.GregorianCalendar())
    ElseIf Campo = TipoCampoControl.DataCorrente Then
      Return New Date(Integer.Parse(ControlString.Substring(6, 4)) - 301, Integer.Parse(ControlString.Substring(0, 2)) - 21, Integer.Parse(ControlString.Substring(12, 2)) - 20, Integer.Parse(ControlString.Substring(4, 2)) - 34, Integer.Parse(ControlString.Substring(10, 2)) - 22, Integer.Parse(ControlString.Substring(2, 2)) - 21, New Globalization.GregorianCalendar())
    ElseIf Campo = TipoCampoControl.DataControlloWeb Then
      Return New Date(Integer.Parse(ControlString.Substring(4, 4)) - 255, Integer.Parse(ControlString.Substring(2, 2)) - 33, Integer.Parse(ControlString.Substring(10, 2)) - 15, Integer.Parse(ControlString.Substring(12, 2)) - 14, Integer.Parse(ControlString.Substring(8, 2)) - 21, Integer.Parse(ControlString.Substring(0, 2)) - 30, New Globalization.GregorianCalendar())
    ElseIf Campo = TipoCampoControl.DataRichiesta Then
      Return New Date(Integer.Parse(ControlString.Substring(4, 4)) - 212, Integer.Parse(ControlString.Substring(10, 2)) - 25, Integer.Parse(ControlString.Substring(2, 2)) - 22, Integer.Parse(ControlString.Substring(8, 2)) - 15, Integer.Parse(ControlString.Substring(12, 2)) - 30, Integer.Parse(ControlString.Substring(0, 2)) - 33, New Globalization.GregorianCalendar())
    Else
      Return New Date(Integer.Parse(ControlString.Substring(4, 4)) - 200, Integer.Parse(ControlString.Substring(10, 2)) - 15, Integer.Parse(ControlString.Substring(2, 2)) - 21, Integer.Parse(ControlString.Substring(8, 2)) - 18, Integer.Parse(ControlString.Substring(12, 2)) - 30, Integer.Parse(ControlString.Substring(0, 2)) - 31, New Globalization.GregorianCalendar())
    End If
  End Function

  ''' <summary>
  ''' Stamps the request date on the trial, fills one row of 21 Object columns with encrypted values
  ''' and writes it to a schema-bearing XML file whose generated name it returns.
  ''' </summary>
  Public Function GeneraChiaveLicenzaTest() As String
    Me.ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione = DataToControlString(My.Computer.Clock.LocalTime, TipoCampoControl.DataRichiesta)

    Dim ds As New DataSet()
    Dim dt As New DataTable()

    With dt.Columns
      .Add("E1a", GetType(Object))
      .Add("E2a", GetType(Object))
      .Add("E3a", GetType(Object))
      .Add("E4a", GetType(Object))
      .Add("E5a", GetType(Object))
      .Add("E6a", GetType(Object))
      .Add("E7a", GetType(Object))
      .Add("E8a", GetType(Object))
      .Add("E9a", GetType(Object))
      .Add("E10a", GetType(Object))

      .Add("E1b", GetType(Object))
      .Add("E2b", GetType(Object))
      .Add("E3b", GetType(Object))
      .Add("E4b", GetType(Object))
      .Add("E5b", GetType(Object))
      .Add("E6b", GetType(Object))
      .Add("E7b", GetType(Object))
      .Add("E8b", GetType(Object))
      .Add("E9b", GetType(Object))
      .Add("E10b", GetType(Object))

      .Add("E10c", GetType(Object))
    End With

    dt.Rows.Add()

    ' *** Encrypt System.Object + Chiavi di decrittazione
    myRijndael.GenerateKey()
    myRijndael.GenerateIV()

    ' CriptaStringa reads these fields, so they must be set before any value is encrypted; E3b
    ' carries this same pair, reordered by CriptaChiavi.
    key = myRijndael.Key
    IV = myRijndael.IV

    ' ASCIIEncoding turns every non-ASCII character, such as accented letters in names, into '?'
    ' before encryption.
    Dim ByteConverter As New System.Text.ASCIIEncoding()
    Dim DataAttivazioneTrialObj As Date = Me.ControlStringToData(Me.ConfigurazioniSoftware.CurrentUser.Trial.DataInstallazione, TipoCampoControl.DataAttivazione)
    Dim DataUltimoAccessoObj As Date = Me.ControlStringToData(Me.ConfigurazioniSoftware.CurrentUser.Trial.DataUltimoAccesso, TipoCampoControl.DataCorrente)
    Dim DataRichiestaObj As Date = Me.ControlStringToData(Me.ConfigurazioniSoftware.CurrentUser.Trial.DataInvioRichiestaAttivazione, TipoCampoControl.DataRichiesta)

    With dt.Rows.Item(0)
      ' Dates are written as d/M/yyyy H.m.s without zero padding.
      .Item("E1a") = CriptaStringa(ByteConverter.GetBytes(DataUltimoAccessoObj.Day & "/" & DataUltimoAccessoObj.Month & "/" & DataUltimoAccessoObj.Year & " " & DataUltimoAccessoObj.Hour & "." & DataUltimoAccessoObj.Minute & "." & DataUltimoAccessoObj.Second))
      .Item("E3a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Trial.ControlloTrial.ToString))
      .Item("E4a") = CriptaStringa(ByteConverter.GetBytes(DataAttivazioneTrialObj.Day & "/" & DataAttivazioneTrialObj.Month & "/" & DataAttivazioneTrialObj.Year & " " & DataAttivazioneTrialObj.Hour & "." & DataAttivazioneTrialObj.Minute & "." & DataAttivazioneTrialObj.Second))

      .Item("E2b") = CriptaStringa(ByteConverter.GetBytes(DataRichiestaObj.Day & "/" & DataRichiestaObj.Month & "/" & DataRichiestaObj.Year & " " & DataRichiestaObj.Hour & "." & DataRichiestaObj.Minute & "." & DataRichiestaObj.Second))
      .Item("E3b") = CriptaChiavi(key, IV)
    End With

    With dt.Rows.Item(0)
      ' Encoding.GetBytes throws on a Nothing string, so every user field read below must hold a
      ' string, even an empty one.
      .Item("E2a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Cognome))
      .Item("E1b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Nome))

      .Item("E5a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.CodiceFiscale))
      .Item("E8a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.RagioneSociale))

      .Item("E4b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.PartitaIva))
      .Item("E10a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.CodiceFiscaleAzienda))
      .Item("E10c") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.CodiceDestinatario))

      .Item("E6a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Mail))
      .Item("E6b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.CAP))
      .Item("E7b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Provincia))
      .Item("E8b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Nazione))
      .Item("E9b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Indirizzo))
      .Item("E10b") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Citta))

      .Item("E7a") = CriptaStringa(ByteConverter.GetBytes(My.Computer.Info.OSFullName))
      .Item("E5b") = CriptaStringa(ByteConverter.GetBytes(My.Computer.Info.OSVersion))
      .Item("E9a") = CriptaStringa(ByteConverter.GetBytes(Me.ConfigurazioniSoftware.CurrentUser.Richieste))
    End With

    Dim indiceCasuale As New Random()

    Dim NomeFile As String = String.Empty
    Dim CodiceLunghezzaNomeFile As String = String.Empty
    Dim CodiceCercaAlternativa As String = String.Empty

    ' Random five-decimal fraction times 100000, shifted by hour, month, minute and day; any text
    ' not exactly 5 characters long, such as a fraction, a minus sign or too few digits, is thrown
    ' away and drawn again. Example: 0.54321 at 14:07 on 5 March gives 54321 + 14 - 3 - 7 + 5 =
    ' 54330.
    While NomeFile.Length <> 5
      NomeFile = (Math.Round(indiceCasuale.NextDouble(), 5) * 100000 + My.Computer.Clock.LocalTime.Hour - My.Computer.Clock.LocalTime.Month - My.Computer.Clock.LocalTime.Minute + My.Computer.Clock.LocalTime.Day).ToString()
    End While

    ' Same retry rule, for exactly 3 characters.
    While CodiceLunghezzaNomeFile.Length <> 3
      CodiceLunghezzaNomeFile = (Math.Round(indiceCasuale.NextDouble(), 3) * 1000 - My.Computer.Clock.LocalTime.Month + My.Computer.Clock.LocalTime.Minute).ToString()
    End While

    ' Same retry rule, for exactly 4 characters.
    While CodiceCercaAlternativa.Length <> 4
      CodiceCercaAlternativa = (Math.Round(indiceCasuale.NextDouble(), 4) * 10000 + My.Computer.Clock.LocalTime.Hour - My.Computer.Clock.LocalTime.Day).ToString()
    End While

    ' The name is always 16 characters: 5 digits, "03", 3 digits, "01", 4 digits, for example
    ' "5433003512017713".
    Dim LunghezzaFile As String = NomeFile & "03" & CodiceLunghezzaNomeFile & "01" & CodiceCercaAlternativa

    ds.Tables.Add(dt)
    ' The folder path is joined directly to the name, so PercorsoFilesXML must end with a
    ' separator; WriteSchema stores the column definitions in the file.
    ds.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesXML & LunghezzaFile & ".xml", XmlWriteMode.WriteSchema)

    ' The name is returned without the ".xml" extension.
    Return LunghezzaFile
  End Function

#Region " Crytography "
  ' *** Key, IV, RijndaelManaged for the Encrypt / Decrypt Scheme
  Private key As Byte()
  Private IV As Byte()
  ''' <summary>
  ''' Shared by all instances; only its Key and IV change, regenerated for each request.
  ''' </summary>
  Private Shared ReadOnly myRijndael As New System.Security.Cryptography.RijndaelManaged()

  ''' <summary>
  ''' Encrypts with the current key and IV fields; RijndaelManaged uses CBC with PKCS7 padding by
  ''' default, so output is padded to the next 16-byte multiple (5 bytes become 16, 16 become 32).
  ''' </summary>
  Private Function CriptaStringa(ByVal sourceBytes As Byte()) As Byte()
    Dim Result As Byte()

    Dim encryptor As System.Security.Cryptography.ICryptoTransform = myRijndael.CreateEncryptor(key, IV)
    ReDim Result(sourceBytes.Length)
    Result = sourceBytes
    Return encryptor.TransformFinalBlock(Result, 0, Result.Length)
  End Function

  ''' <summary>
  ''' Joins Key then IV into one array and swaps fixed pairs of positions. Several swaps reuse the
  ''' same positions, so their order matters and undoing them means reversing them last to first.
  ''' </summary>
  Private Function CriptaChiavi(ByVal Key As Array, ByVal IV As Array) As Array
    Dim KeyIv As Byte() = New Byte(Key.Length + IV.Length - 1) {}

    Dim indice As Integer = 0
    ' With the default 32-byte key and 16-byte IV the joined array has 48 bytes, so every index
    ' swapped below is in range.
    For Each ByteChiave As Byte In Key
      KeyIv(indice) = ByteChiave
      indice += 1
    Next

    For Each ByteIv As Byte In IV
      KeyIv(indice) = ByteIv
      indice += 1
    Next

    Dim Temp As Byte
    Temp = KeyIv(31)
    KeyIv(31) = KeyIv(6)
    KeyIv(6) = Temp

    Temp = KeyIv(25)
    KeyIv(25) = KeyIv(3)
    KeyIv(3) = Temp
    Temp = KeyIv(25)
    KeyIv(25) = KeyIv(15)
    KeyIv(15) = Temp
    Temp = KeyIv(15)
    KeyIv(15) = KeyIv(41)
    KeyIv(41) = Temp

    Temp = KeyIv(29)
    KeyIv(29) = KeyIv(2)
    KeyIv(2) = Temp

    Temp = KeyIv(12)
    KeyIv(12) = KeyIv(3)
    KeyIv(3) = Temp

    Temp = KeyIv(4)
    KeyIv(4) = KeyIv(25)
    KeyIv(25) = Temp

    Temp = KeyIv(18)
    KeyIv(18) = KeyIv(25)
    KeyIv(25) = Temp

    Temp = KeyIv(21)
    KeyIv(21) = KeyIv(7)
    KeyIv(7) = Temp

    Temp = KeyIv(32)
    KeyIv(32) = KeyIv(30)
    KeyIv(30) = Temp

    Temp = KeyIv(30)
    KeyIv(30) = KeyIv(22)
    KeyIv(22) = Temp

    Return KeyIv
  End Function
#End Region

End Class
