' Holds the user's application settings and persists them as a two-column Codice/Valore table in
' Parametri.xml under the folder given by ConfigurazioniSoftware.PercorsoFilesXML.
' ConfigurazioniSoftware must be assigned before Load or Save is called, because both build the
' file path from it. Load fills the properties by dispatching on each row's code, and Save writes
' every persisted property back under the same codes. Dates travel as dd-mm-yyyy text, and HasData
' tells callers whether the values came from a file or are still the built-in defaults.
Option Explicit On
Option Infer Off
Option Strict On

Imports FunzioniComuni


Public Class Opzioni

   ''' <summary>
   ''' Shared configuration object; Load and Save read PercorsoFilesXML and FastOpenXml from it, so
   ''' using either with this unset fails on a null reference.
   ''' </summary>
   Private _ConfigurazioniSoftware As ConfigurazioniSoftware
   Public Property ConfigurazioniSoftware() As ConfigurazioniSoftware
      Get
         Return (_ConfigurazioniSoftware)
      End Get
      Set(ByVal value As ConfigurazioniSoftware)
         _ConfigurazioniSoftware = value
      End Set
   End Property

#Region "Load & Save parametri"

   ''' <summary>
   ''' FunzioniStringhe is used only by Save to build the date strings; FunzioniFiles is used only
   ''' by Load to test whether the file exists.
   ''' </summary>
   Private ReadOnly FunzioniStringhe As New FormattaStringhe
   Private ReadOnly FunzioniFiles As New GestioneFiles

   ''' <summary>
   ''' Reads the settings file if it exists and assigns each known code to its property; unknown
   ''' codes are ignored and codes absent from the file leave the property at its default. Numeric
   ''' and boolean conversions are not guarded, so a malformed value in those rows throws out of
   ''' Load and HasData is not set.
   ''' </summary>
   Public Sub Load()
      Dim vPercorso As String = Me.ConfigurazioniSoftware.PercorsoFilesXML & "\Parametri.xml"
      ' When the file is missing only the language is decided here; every other property keeps its
      ' initializer value and HasData becomes False.
      If Me.FunzioniFiles.File.TestaEsistenza(vPercorso) Then
         Dim vParametri As New DataTable
         With vParametri.Columns
            If .Count = 0 Then
               .Add("Codice", GetType(System.String))
               .Add("Valore", GetType(System.String))
            End If
         End With
         ' FastOpenXml receives the tables in a list, and the loop below reads its results from
         ' vParametri, so the rows are expected to land in this same table instance.
         Dim vTable As New List(Of DataTable)
         vTable.Add(vParametri)
         Me.ConfigurazioniSoftware.FastOpenXml(vTable, vPercorso)
         For Each vRowP As DataRow In vParametri.Rows
            Select Case vRowP("Codice").ToString
               ' Upper-cased so that comparisons against "ITALIANO", such as the one in
               ' SoftwareUpdate, match whatever case the file holds.
               Case "LINGUA" : Me.LinguaUtente = vRowP("Valore").ToString.ToUpper
               ' The cell is a String, so CType goes through VB's string conversion: "30" becomes
               ' 30 and "True" becomes True, matching the text that Save writes for these types.
               Case "PROPONI SALVATAGGI OGNI" : Me.ProponiSalvataggiOgni = CType(vRowP("Valore"), System.Int32)
               Case "SHOW MESSAGE ON SAVE" : Me.ShowMessageOnSave = CType(vRowP("Valore"), System.Boolean)
               Case "IMMAGINI XLS PERC" : Me.ImmagineDimensionePerc = CType(vRowP("Valore"), System.Int32)
               Case "PATH DEFINITO PER OGNI ARTICOLO" : Me.HasDifferentPathForEachItem = CType(vRowP("Valore"), System.Boolean)
               Case "EXCEL IMMAGINE A DESTRA" : Me.HasImmagineDestra = CType(vRowP("Valore"), System.Boolean)
               Case "EXCEL STAMPA CAMPI VUOTI" : Me.HasBlankFields = CType(vRowP("Valore"), System.Boolean)
               Case "SFONDO MASCHERE" : Try
                  Me.FileSfondo = vRowP("Valore").ToString
               Catch ex As Exception
               End Try
               Case "LAST IMAGE PATH" : Me.LastImagePath = vRowP("Valore").ToString
               Case "SCREEN SIZE" : Me.ScreenSize = vRowP("Valore").ToString
               Case "MONITOR SETTINGS" : Me.MonitorSettings = vRowP("Valore").ToString
               ' Fixed-position parse of dd-mm-yyyy: characters 0-1 give the day, 3-4 the month
               ' and everything from index 6 the year. A short or non-numeric value is swallowed
               ' and the property keeps its previous value.
               Case "DATA TEST AGGIORNAMENTI" : Try 'gg-mm-yyyy
                     Dim tmp As String = vRowP("Valore").ToString
                     DataTestAggiornamenti = New DateTime(Integer.Parse(tmp.Substring(6)), Integer.Parse(tmp.Substring(3, 2)), Integer.Parse(tmp.Substring(0, 2)), New System.Globalization.GregorianCalendar)
                  Catch ex As Exception
                  End Try
               Case "DATA TEST PROMOZIONI" : Try
                     Dim tmp As String = vRowP("Valore").ToString
                     DataTestPromozioni = New DateTime(Integer.Parse(tmp.Substring(6)), Integer.Parse(tmp.Substring(3, 2)), Integer.Parse(tmp.Substring(0, 2)), New System.Globalization.GregorianCalendar)
                  Catch ex As Exception
                  End Try
               Case "DATA TEST RINNOVO WEB" : Try
                     Dim tmp As String = vRowP("Valore").ToString
                     Me.DataTestRinnovoWeb = New Date(Integer.Parse(tmp.Substring(6)), Integer.Parse(tmp.Substring(3, 2)), Integer.Parse(tmp.Substring(0, 2)), New System.Globalization.GregorianCalendar)
                  Catch ex As Exception
                  End Try
               Case "PUO INVIARE MAIL VIA SOFTWARE" : Me.CanSendMail = CType(vRowP("Valore"), System.Boolean)
            End Select
         Next
         vParametri.Dispose()
         ' Marks that the values came from the file rather than from defaults.
         Me.HasData = True
      Else
         ' Falls back to the OS culture: a NativeName such as "italiano (Italia)" upper-cases to
         ' start with "ITALIANO"; every other culture gets "ENGLISH".
         Me.LinguaUtente = System.Globalization.CultureInfo.CurrentCulture.NativeName
         If Left(Me.LinguaUtente, 8).ToUpper = "ITALIANO" Then
            Me.LinguaUtente = "ITALIANO"
         Else
            Me.LinguaUtente = "ENGLISH"
         End If
         Me.HasData = False
      End If
   End Sub

   ''' <summary>
   ''' Rebuilds the whole table from the current properties and overwrites the file, so any property
   ''' not listed here is not persisted. Row order is irrelevant to Load, which matches by code; the
   ''' codes must stay identical to the Select Case labels there.
   ''' </summary>
   Public Sub Save()
      Dim dsDati As New DataSet
      Dim vParam As New DataTable
      With vParam
         .Columns.Add("Codice", GetType(System.String))
         .Columns.Add("Valore", GetType(System.String))
         .Rows.Add(New Object() {"LINGUA", Me.LinguaUtente})
         .Rows.Add(New Object() {"PROPONI SALVATAGGI OGNI", Me.ProponiSalvataggiOgni})
         .Rows.Add(New Object() {"SHOW MESSAGE ON SAVE", Me.ShowMessageOnSave})
         .Rows.Add(New Object() {"IMMAGINI XLS PERC", Me.ImmagineDimensionePerc})
         .Rows.Add(New Object() {"PATH DEFINITO PER OGNI ARTICOLO", Me.HasDifferentPathForEachItem})
         .Rows.Add(New Object() {"EXCEL IMMAGINE A DESTRA", Me.HasImmagineDestra})
         .Rows.Add(New Object() {"EXCEL STAMPA CAMPI VUOTI", Me.HasBlankFields})
         .Rows.Add(New Object() {"LAST IMAGE PATH", Me.LastImagePath})
         .Rows.Add(New Object() {"SFONDO MASCHERE", Me.FileSfondo})
         ' Load reads day and month at fixed offsets 0 and 3, so each must occupy exactly two
         ' characters; the "0" prefix passed through Stringa_Destra with length 2 keeps that
         ' layout for single-digit values.
         .Rows.Add(New Object() {"DATA TEST RINNOVO WEB", FunzioniStringhe.Stringa_Destra("0" & Me.DataTestRinnovoWeb.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & Me.DataTestRinnovoWeb.Month, 2) & "-" & Me.DataTestRinnovoWeb.Year})
         .Rows.Add(New Object() {"DATA TEST AGGIORNAMENTI", FunzioniStringhe.Stringa_Destra("0" & Me.DataTestAggiornamenti.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & Me.DataTestAggiornamenti.Month, 2) & "-" & Me.DataTestAggiornamenti.Year})
         .Rows.Add(New Object() {"DATA TEST PROMOZIONI", FunzioniStringhe.Stringa_Destra("0" & Me.DataTestPromozioni.Day, 2) & "-" & FunzioniStringhe.Stringa_Destra("0" & Me.DataTestPromozioni.Month, 2) & "-" & Me.DataTestPromozioni.Year})
         .Rows.Add(New Object() {"PUO INVIARE MAIL VIA SOFTWARE", Me.CanSendMail})
         .Rows.Add(New Object() {"MONITOR SETTINGS", Me.MonitorSettings})
         .Rows.Add(New Object() {"SCREEN SIZE", Me.ScreenSize})
      End With
      dsDati.Tables.Add(vParam)
      ' WriteSchema stores the column definitions in the file alongside the rows.
      dsDati.WriteXml(Me.ConfigurazioniSoftware.PercorsoFilesXML & "Parametri.xml", System.Data.XmlWriteMode.WriteSchema)
      vParam.Dispose()
      dsDati.Dispose()
      Me.HasData = True
   End Sub

   ''' <summary>
   ''' True after a successful Load from file or after any Save; False when Load found no file.
   ''' </summary>
   Private _HasData As Boolean
   Public Property HasData() As Boolean
      Get
         Return (_HasData)
      End Get
      Set(ByVal value As Boolean)
         _HasData = value
      End Set
   End Property
   ''' <summary>
   ''' Neither Load nor Save reads or writes this flag; its value lives only in memory.
   ''' </summary>
   Private _IsLinguaModificata As Boolean
   Public Property IsLinguaModificata() As Boolean
      Get
         Return _IsLinguaModificata
      End Get
      Set(ByVal value As Boolean)
         _IsLinguaModificata = value
      End Set
   End Property

   ''' <summary>
   ''' Starts 31 days before the instance is created, so without a stored value SoftwareUpdate sees
   ''' 31 elapsed days: past its 10-day threshold but not its 180-day one.
   ''' </summary>
   Private _DataTestAggiornamenti As Date = DateAdd(DateInterval.Day, -31, Now)
   Public Property DataTestAggiornamenti() As Date
      Get
         Return (_DataTestAggiornamenti)
      End Get
      Set(ByVal value As Date)
         _DataTestAggiornamenti = value
      End Set
   End Property

   Private _DataTestPromozioni As Date = DateAdd(DateInterval.Day, -31, Now)
   Public Property DataTestPromozioni() As Date
      Get
         Return (_DataTestPromozioni)
      End Get
      Set(ByVal value As Date)
         _DataTestPromozioni = value
      End Set
   End Property

   Private _DataTestRinnovoWeb As Date = DateAdd(DateInterval.Day, -31, Now)
   Public Property DataTestRinnovoWeb() As Date
      Get
         Return (_DataTestRinnovoWeb)
      End Get
      Set(ByVal value As Date)
         _DataTestRinnovoWeb = value
      End Set
   End Property

   ''' <summary>
   ''' An empty value means "not set". The getter then derives the language from
   ''' CurrentCulture.Name, where "it-IT" gives ITALIANO and anything else gives ENGLISH, without
   ''' storing the result.
   ''' </summary>
   Private _LinguaUtente As String = String.Empty
   Public Property LinguaUtente() As String
      Get
         If _LinguaUtente.Length = 0 Then
            If System.Globalization.CultureInfo.CurrentCulture.Name.ToLower.StartsWith("it-") Then
               Return "ITALIANO"
            Else
               Return "ENGLISH"
            End If
         Else
            Return (_LinguaUtente)
         End If
      End Get
      Set(ByVal value As String)
         _LinguaUtente = value
      End Set
   End Property

   Private _FileSfondo As String = String.Empty
   Public Property FileSfondo() As String
      Get
         Return (_FileSfondo)
      End Get
      Set(ByVal value As String)
         If value = _FileSfondo Then
         Else
            _FileSfondo = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Default of 30, persisted under "PROPONI SALVATAGGI OGNI".
   ''' </summary>
   Private _ProponiSalvataggiOgni As Integer = 30
   Public Property ProponiSalvataggiOgni() As Integer
      Get
         Return (_ProponiSalvataggiOgni)
      End Get
      Set(ByVal value As Integer)
         If value = _ProponiSalvataggiOgni Then
         Else
            _ProponiSalvataggiOgni = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Not included in Load or Save, so it is lost when the application closes.
   ''' </summary>
   Private _UserAbilitazione_Temp As String = String.Empty
   Public Property UserAbilitazione_Temp() As String
      Get
         Return (_UserAbilitazione_Temp)
      End Get
      Set(ByVal value As String)
         If value = _UserAbilitazione_Temp Then
         Else
            _UserAbilitazione_Temp = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Default of 100, persisted under "IMMAGINI XLS PERC".
   ''' </summary>
   Private _ImmagineDimensionePerc As Integer = 100
   Public Property ImmagineDimensionePerc() As Integer
      Get
         Return (_ImmagineDimensionePerc)
      End Get
      Set(ByVal value As Integer)
         If value = _ImmagineDimensionePerc Then
         Else
            _ImmagineDimensionePerc = value
         End If
      End Set
   End Property

   Private _HasDifferentPathForEachItem As Boolean
   Public Property HasDifferentPathForEachItem() As Boolean
      Get
         Return (_HasDifferentPathForEachItem)
      End Get
      Set(ByVal value As Boolean)
         _HasDifferentPathForEachItem = value
      End Set
   End Property

   Private _ShowMessageOnSave As Boolean
   Public Property ShowMessageOnSave() As Boolean
      Get
         Return (_ShowMessageOnSave)
      End Get
      Set(ByVal value As Boolean)
         _ShowMessageOnSave = value
      End Set
   End Property

   Private _HasImmagineDestra As Boolean
   Public Property HasImmagineDestra() As Boolean
      Get
         Return (_HasImmagineDestra)
      End Get
      Set(ByVal value As Boolean)
         _HasImmagineDestra = value
      End Set
   End Property

   Private _HasBlankFields As Boolean
   Public Property HasBlankFields() As Boolean
      Get
         Return (_HasBlankFields)
      End Get
      Set(ByVal value As Boolean)
         _HasBlankFields = value
      End Set
   End Property

   ''' <summary>
   ''' Defaults to True, unlike the other boolean settings, which start False.
   ''' </summary>
   Private _CanSendMail As Boolean = True
   Public Property CanSendMail() As Boolean
      Get
         Return (_CanSendMail)
      End Get
      Set(ByVal value As Boolean)
         If value = _CanSendMail Then
         Else
            _CanSendMail = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' The customer code sent with the archives to support.
   ''' </summary>
   Public Property ClientID As String = String.Empty

   ''' <summary>
   ''' Kept as opaque text; Load and Save pass it through unchanged.
   ''' </summary>
   Private _MonitorSettings As String = String.Empty
   Public Property MonitorSettings() As String
      Get
         Return (_MonitorSettings)
      End Get
      Set(ByVal value As String)
         _MonitorSettings = value
      End Set
   End Property

   Private _ScreenSize As String = String.Empty
   Public Property ScreenSize() As String
      Get
         Return (_ScreenSize)
      End Get
      Set(ByVal value As String)
         If value = _ScreenSize Then
         Else
            _ScreenSize = value
         End If
      End Set
   End Property

   ''' <summary>
   ''' Persisted under "LAST IMAGE PATH" with no validation of the stored text.
   ''' </summary>
   Private _LastImagePath As String = String.Empty
   Public Property LastImagePath() As String
      Get
         Return (_LastImagePath)
      End Get
      Set(ByVal value As String)
         If value = _LastImagePath Then
         Else
            _LastImagePath = value
         End If
      End Set
   End Property

#End Region

End Class
