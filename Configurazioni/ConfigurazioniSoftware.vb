' Holds the settings object shared by the whole application: folder paths under the startup
' directory, the current user and options, shared image lists, and the localized description table
' that every form routine here reads. GetFilters and FastOpenXml turn catalog tables and XML files
' into filtered views and DataTable rows. Form setup follows a fixed order.
' ConfigurazioneStandardOggetti, or its child variant for containers, sorts positioned controls
' into row and column lists and styles and localizes each control through
' ConfigurazioneStandardSingleObj; PositioningObjects then places them. AzzeraForm, RiempiForm,
' CreateTable and SalvataggioDati walk the same nested panels and tabs to clear, fill, describe
' and save data-bound controls, matching each control to a row column through its DataField.
Imports System.Windows.Forms
Imports System.Xml
Imports SpreadsheetGear.Windows.Forms
Imports System.Drawing
Imports Telerik.WinControls

''' <summary>
''' Callers assign the image lists, the toolbar images and the language table after the object is
''' built. The folder paths are not stored; each read rebuilds them from MainDirectory and, for
''' templates, from CurrentOptions.
''' </summary>
Public Class ConfigurazioniSoftware
    Public ReadOnly Constants As New ConstantsClass
    Public ReadOnly ActiveScreen As New ScreenClass
    '
    Public Const nCampiMax As Integer = 35
    Public Const nCampiTabellaMax As Integer = 10
    Public Const nFotoMAX As Integer = 200
    ''' <summary>
    ''' Read once, when the instance is created. Every Percorso path and FileUtente is built from
    ''' this value, so a later change of the process's current directory does not move them.
    ''' </summary>
    Public ReadOnly MainDirectory As String = My.Computer.FileSystem.CurrentDirectory
    '
    Private _CurrentUser As New User
    ''' <summary>
    ''' This field and _CurrentUser both start as new objects, so CurrentUser and CurrentOptions are
    ''' never Nothing unless a caller assigns Nothing. PercorsoFilesModelli reads CurrentOptions on
    ''' every access.
    ''' </summary>
    Private _CurrentOptions As New Opzioni

    ''' <summary>
    ''' Maps a description index to its text in the user's language. It starts as Nothing and is
    ''' read through Item by the label, button, grid, menu, toolbar and validation code. It must
    ''' therefore be assigned before any form is configured, and it must hold every index those
    ''' controls use, because Item throws for a missing key.
    ''' </summary>
    Public DescrizioniInLingua As Generic.Dictionary(Of Integer, String)
    Public frmAvvio As Form

    Dim _imlStandard As ImageList
    Dim _imlMenu As ImageList
    Dim _imlCheck As ImageList
    Dim _imlOrdina As ImageList
    Dim _imlLingue As ImageList
    ''' <summary>
    ''' Uses the default, case-sensitive comparer, so keys that differ only in letter case are
    ''' separate entries.
    ''' </summary>
    Public ReadOnly ToolbarImageList As New Dictionary(Of String, System.Drawing.Image)
    '
    ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles


    ''' <summary>
    ''' Returns the fixed value 50 on every read. No field or setting changes it.
    ''' </summary>
    Public ReadOnly Property RecordMAX As Integer
        Get
            Return 50
        End Get
    End Property
    ''' <summary>
    ''' Every folder path ends with a backslash, so callers append a bare file or subfolder name.
    ''' The XML folder is the main directory itself; the others are named subfolders of it.
    ''' </summary>
    Public ReadOnly Property PercorsoFilesXML As String
        Get
            Return MainDirectory & "\"
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesDB As String
        Get
            Return MainDirectory & "\Dati\"
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesTemp As String
        Get
            Return MainDirectory & "\Temp\"
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesCopie As String
        Get
            Return MainDirectory & "\Backup\"
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesWeb As String
        Get
            Return MainDirectory & "\Web\"
        End Get
    End Property
    ''' <summary>
    ''' Only the exact upper-case value ITALIANO selects the Italian template folder. Any other
    ''' value falls back to the English folder, including a lower-case spelling or an empty string.
    ''' </summary>
    Public ReadOnly Property PercorsoFilesModelli As String
        Get
            Dim strPercorso As String
            If CurrentOptions.LinguaUtente = "ITALIANO" Then
                strPercorso = MainDirectory & "\Templates\it\"
            Else
                strPercorso = MainDirectory & "\Templates\en\"
            End If
            '
            Return strPercorso
        End Get
    End Property
    Public ReadOnly Property PercorsoFilesSfondi As String
        Get
            Return MainDirectory & "\Sfondi\"
        End Get
    End Property


    ' *****************************************************************************************
    ' *****************************************************************************************
    ' INIZIO * CLASSI
    Public Property CurrentUser As User
        Set(value As User)
            _CurrentUser = value
        End Set
        Get
            Return _CurrentUser
        End Get
    End Property
    Public Property CurrentOptions As Opzioni
        Set(value As Opzioni)
            _CurrentOptions = value
        End Set
        Get
            Return _CurrentOptions
        End Get
    End Property
    ' FINE * CLASSI
    ' *****************************************************************************************


    ReadOnly Property FileTrial As String
        Get
            ' The license-related file names are joined to the XML folder, while FileUtente is
            ' joined to MainDirectory directly. Both resolve to the same folder, because
            ' PercorsoFilesXML is MainDirectory plus a backslash.
            Return Me.PercorsoFilesXML & "ctmbpftu.dll"
        End Get
    End Property
    ReadOnly Property FileTrial_Old As String
        Get
            Return Me.PercorsoFilesXML & "ctebbprlut.dll"
        End Get
    End Property
    ReadOnly Property FileLicenza As String
        Get
            Return Me.PercorsoFilesXML & "dfymrne.dll"
        End Get
    End Property
    ReadOnly Property FileUtente As String
        Get
            Return Me.MainDirectory & "\" & "DatiUtente.xml"
        End Get
    End Property

    ''' <summary>
    ''' Plain get and set wrappers. Each list stays Nothing until a caller assigns it.
    ''' </summary>
    Public Property imlStandard As ImageList
        Set(value As ImageList)
            _imlStandard = value
        End Set
        Get
            Return _imlStandard
        End Get
    End Property
    Public Property imlMenu As ImageList
        Set(value As ImageList)
            _imlMenu = value
        End Set
        Get
            Return _imlMenu
        End Get
    End Property
    Public Property imlCheck As ImageList
        Set(value As ImageList)
            _imlCheck = value
        End Set
        Get
            Return _imlCheck
        End Get
    End Property
    Public Property imlOrdina As ImageList
        Set(value As ImageList)
            _imlOrdina = value
        End Set
        Get
            Return _imlOrdina
        End Get
    End Property
    Public Property imlLingue As ImageList
        Set(value As ImageList)
            _imlLingue = value
        End Set
        Get
            Return _imlLingue
        End Get
    End Property

    ''' <summary>
    ''' Adds the image or overwrites it, so a second call with the same key replaces the first
    ''' image. A call with an empty or Nothing key, or with a Nothing image, returns at once and
    ''' leaves the dictionary unchanged.
    ''' </summary>
    Public Sub EnsureToolbarImage(key As String, image As System.Drawing.Image)
        If String.IsNullOrEmpty(key) OrElse image Is Nothing Then
            Exit Sub
        End If

        If ToolbarImageList.ContainsKey(key) Then
            ToolbarImageList(key) = image
        Else
            ToolbarImageList.Add(key, image)
        End If
    End Sub
    ''' <summary>
    ''' Returns Nothing both for an empty key and for a key never registered through
    ''' EnsureToolbarImage, so callers must test the result before they draw it.
    ''' </summary>
    Public Function GetToolbarImage(key As String) As System.Drawing.Image
        If Not String.IsNullOrEmpty(key) AndAlso ToolbarImageList.ContainsKey(key) Then
            Return ToolbarImageList(key)
        End If

        Return Nothing
    End Function


    ''' <summary>
    ''' Crea le viste in base agli argomenti passati
    ''' </summary>
    ''' <param name="NomeCatalogo"></param>
    ''' <param name="dtArchivio"></param>
    ''' <param name="collFiltri_Esatti"></param>
    ''' <param name="collFiltri_GridCombo"></param>
    ''' <param name="collFiltri_Parziali"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Function GetFilters(NomeCatalogo As String, dtArchivio As DataTable, collFiltri_Esatti As Generic.Dictionary(Of String, String), collFiltri_GridCombo As Generic.Dictionary(Of Integer, String), collFiltri_Parziali As Generic.Dictionary(Of String, String)) As DataView
        ' Exact filters become a DataView RowFilter expression. Each clause is followed by AND,
        ' and the final IsGood term closes the chain, so the expression stays valid even when
        ' there are no exact filters. For example, {Autore: O'Brien} gives [Autore] = 'O''Brien'
        ' AND IsGood.
        Dim strFiltri As New System.Text.StringBuilder
        For Each strCampo In collFiltri_Esatti.Keys
            ' A key with the @#@ prefix names a column that the filter tests by itself as a truth
            ' value. The value N gives NOT [name]; any other value gives [name]. Substring(3)
            ' strips the three-character prefix before bracketing.
            If strCampo.StartsWith("@#@") Then 'Penso a tabella o sala impostata agli archivi
                If collFiltri_Esatti(strCampo) = "N" Then
                    strFiltri.Append("NOT ")
                End If
                strFiltri.Append("[" & strCampo.Substring(3).Trim & "]")
            ElseIf strCampo.StartsWith("#@#") Then 'Penso a filtro impostato da chiamata
                ' A key with the #@# prefix carries a ready-made expression that is appended
                ' unchanged after its prefix is removed. It must therefore already be valid
                ' RowFilter syntax; its dictionary value is ignored.
                strFiltri.Append(strCampo.Substring(3).Trim)
            Else
                ' Single quotes in the value are doubled so the string literal stays closed inside
                ' the filter expression.
                strFiltri.Append("[" & strCampo & "] " & "= " & "'" & collFiltri_Esatti(strCampo).Replace("'", "''") & "'")
            End If
            strFiltri.Append(" AND ")
        Next

        ' Siccome il filtro parziale può contenere sia AND sia OR devo gestirlo via codice
        If Not dtArchivio.Columns.Contains("IsGood") Then
            ' Partial filters are checked row by row in code, and the result is stored in an
            ' IsGood column. The column is added to the caller's own table on first use and stays
            ' there, and every call rewrites it for every row.
            dtArchivio.Columns.Add("IsGood", GetType(Boolean))
        End If

        Dim IsGood As Boolean
        Dim strTesto As String
        Dim strParole As Generic.List(Of String)
        For Each objRiga As DataRow In dtArchivio.Rows
            IsGood = True
            ' A row passes only when every partial field matches. Within one field, it is enough
            ' for any one of the <<OR>> alternatives to be found.
            For Each campo In collFiltri_Parziali.Keys
                Dim IsGood_Fld As Boolean = False
                strTesto = collFiltri_Parziali(campo)
                strParole = New Generic.List(Of String)
                ' Splits the search text on <<OR>> in any letter case. For "rosso <<OR>> blu" the
                ' marker is at index 6, so Substring(0, 5) keeps "rosso"; the minus one drops the
                ' space before the marker. The text after index 6 + 6 trims to "blu", giving
                ' [rosso, blu].
                While strTesto.ToUpper.Contains("<<OR>>")
                    strParole.Add(strTesto.Substring(0, strTesto.ToUpper.IndexOf("<<OR>>") - 1).TrimEnd)
                    strTesto = strTesto.Substring(strTesto.ToUpper.IndexOf("<<OR>>") + 6).Trim
                End While
                'Aggiungo l'ultima o l'unica parola cercata
                strParole.Add(strTesto)
                '
                For Each strParola In strParole
                    ' A case-insensitive substring test on the cell text, with single quotes in
                    ' the cell doubled first. A DBNull cell becomes empty text, so it only matches
                    ' an empty word, which every cell contains.
                    If objRiga(campo).ToString.Replace("'", "''").ToLower.Contains(strParola.ToLower) Then
                        IsGood_Fld = True
                        Exit For
                    End If
                Next
                '
                If Not IsGood_Fld Then
                    IsGood = False
                    Exit For
                End If
            Next

            ' With no partial filters the inner loop does not run. Every row then keeps IsGood
            ' True, and only the exact clauses decide.
            objRiga("IsGood") = IsGood
        Next

        strFiltri.Append("IsGood")

        ' CurrentRows leaves out deleted rows. The view filters the caller's table in place rather
        ' than working on a copy.
        Dim dvTemp As New DataView(dtArchivio, strFiltri.ToString, String.Empty, DataViewRowState.CurrentRows)
        ' Grid-combo filters keep a row only when one of its side-table files matches. Without
        ' them, the first view is returned as it is.
        If collFiltri_GridCombo.Count > 0 Then
            Using dtFiltrato As New DataTable
                ' The result table copies the name and type of every source column, IsGood
                ' included, so that ImportRow can carry each row's values across.
                Dim NewColumnCollection As DataColumnCollection = dtFiltrato.Columns
                '
                For Each objCol As DataColumn In dvTemp.Table.Columns
                    NewColumnCollection.Add(objCol.ToString, objCol.DataType)
                Next
                NewColumnCollection = Nothing
                '
                For Each objRiga As DataRowView In dvTemp
                    For Each indTab In collFiltri_GridCombo.Keys
                        ' The side file path is built from the table index, padded to two digits,
                        ' and the row's Codice value. Index 3 with Codice 125 gives
                        ' Dati\<catalog>\Tabelle\T03_C125.xml. The source table must therefore
                        ' have a Codice column.
                        Dim FileName As String = Me.PercorsoFilesDB & NomeCatalogo & "\Tabelle\T" & indTab.ToString.PadLeft(2, "0"c) & "_C" & objRiga("Codice").ToString & ".xml"
                        ' A missing file never admits the row. An existing file admits it when its
                        ' first table has at least one record that passes that index's filter.
                        If FunzioniFiles.File.TestaEsistenza(FileName) Then
                            Dim ds As New DataSet
                            ds.ReadXml(FileName)
                            ' The filter text for this index is applied as a RowFilter to
                            ' ds.Tables(0), so it must name columns of that file rather than of
                            ' the catalog table.
                            Dim dvTab As New DataView(ds.Tables(0), collFiltri_GridCombo(indTab), String.Empty, DataViewRowState.CurrentRows)
                            If dvTab.Count > 0 Then
                                ' The row is imported once for each matching index, and its values
                                ' are taken from the source row as they are, IsGood included.
                                dtFiltrato.ImportRow(objRiga.Row)
                            End If
                        End If
                    Next
                Next
                '
                Return New DataView(dtFiltrato, String.Empty, String.Empty, DataViewRowState.CurrentRows)
            End Using
        Else
            Return dvTemp
        End If
    End Function

#Region "Gestione trasferimento dati verso il sito"
    ''' <summary>
    ''' Ignores all of its inputs: on every call it clears objReturn and returns OK.
    ''' </summary>
    Function InviaDataWeb(strData As String, Optional ByRef objReturn As String = "", Optional operation As String = "", Optional isCheck As Boolean = False) As String
        'non piu necessaria la verifica tramite invio file
        objReturn = String.Empty
        Return "OK"
    End Function
    ''' <summary>
    ''' Builds the shop request address as a query string from the current user's details. Only
    ''' ampersands in the company name, the personal names and the street address are replaced by
    ''' %26, so those fields can't split the query into extra parameters. The other values are
    ''' appended as they are.
    ''' </summary>
    Public Function GetSoftwareRequestsPage(GestioneLicenza As Licenza, RequestType As RequestTypeEnum) As String
        Dim strParametriPagina As New System.Text.StringBuilder
        strParametriPagina.Append("http://shop.catalogsoftware.example?")
        '
        With Me.CurrentUser
            strParametriPagina.Append("Email=" & .Mail)
            ' A company name, when present, is sent instead of first and last name. In the same
            ' way, the company tax code takes precedence over the personal one.
            If .RagioneSociale.Length > 0 Then
                strParametriPagina.Append("&RagioneSociale=" & .RagioneSociale.Replace("&", "%26"))
            Else
                strParametriPagina.Append("&Cognome=" & .Cognome.Replace("&", "%26"))
                strParametriPagina.Append("&Nome=" & .Nome.Replace("&", "%26"))
            End If
            Dim strCF As String
            If .CodiceFiscaleAzienda.Length > 0 Then
                strCF = .CodiceFiscaleAzienda
            Else
                strCF = .CodiceFiscale
            End If
            strParametriPagina.Append("&Indirizzo=" & .Indirizzo.Replace("&", "%26"))
            strParametriPagina.Append("&CAP=" & .CAP)
            strParametriPagina.Append("&Comune=" & .Citta)
            strParametriPagina.Append("&Provincia=" & .Provincia)
            strParametriPagina.Append("&CodiceFiscale=" & strCF)
            strParametriPagina.Append("&PartitaIVA=" & .PartitaIva)
            strParametriPagina.Append("&CodiceDestinatario=" & .CodiceDestinatario)
            strParametriPagina.Append("&Nazione=" & .Nazione)
            '
            If RequestType = RequestTypeEnum.OttieniCredenziali Then
                ' The request type picks the tail of the query. A credentials request adds fkey=1,
                ' a purchase adds the product name and the installation time, and any other type
                ' asks for the product name with the renewal suffix.
                strParametriPagina.Append("&fkey=1")
            ElseIf RequestType = RequestTypeEnum.AcquistoLicenza Then
                strParametriPagina.Append("&Prod=" & Constants.Application.NomeSoftware)
                ' The stored installation value is decoded by the Licenza object and then written
                ' as year-month-day-hour-minute-second, in 24-hour form. Each part after the year
                ' is padded to two digits, so month 3 becomes 03 and minute 7 becomes 07.
                Dim dtDataInstallazione As Date = GestioneLicenza.ControlStringToData(Me.CurrentUser.Trial.DataInstallazione, Licenza.TipoCampoControl.DataAttivazione)
                strParametriPagina.Append("&DataInstallazione=" & dtDataInstallazione.Year & "-" & dtDataInstallazione.Month.ToString.PadLeft(2, "0"c) & "-" & dtDataInstallazione.Day.ToString.PadLeft(2, "0"c) & "-" & dtDataInstallazione.Hour.ToString.PadLeft(2, "0"c) & "-" & dtDataInstallazione.Minute.ToString.PadLeft(2, "0"c) & "-" & dtDataInstallazione.Second.ToString.PadLeft(2, "0"c))
            Else
                strParametriPagina.Append("&Prod=" & Constants.Application.NomeSoftware & "-rinnovo")
            End If
        End With

        Return strParametriPagina.ToString
    End Function
#End Region

    ''' <summary>
    ''' Sostituisce la dicitura CommonObj con Configurazioni
    ''' </summary>
    ''' <param name="XmlFileName"></param>
    ''' <remarks></remarks>
    Sub AllineaClassi(XmlFileName As String)
        ' Reads the whole file into memory and rewrites it only when the old class name may be
        ' present. The presence test ignores case, but Replace matches only the exact casing
        ' CommonObj. A file holding only other casings is therefore written back with the same
        ' text.
        Dim strXmlScrollCat As New IO.StreamReader(XmlFileName)
        Dim strTesto As String = strXmlScrollCat.ReadToEnd
        strXmlScrollCat.Close()
        '
        If strTesto.ToLower.Contains("commonobj") Then
            strTesto = strTesto.Replace("CommonObj", "Configurazioni")
            ' False opens the writer in overwrite mode, so the corrected text replaces the file's
            ' content instead of being appended to it.
            Dim strXmlScrollCat_New As New IO.StreamWriter(XmlFileName, False)
            strXmlScrollCat_New.Write(strTesto)
            strXmlScrollCat_New.Close()
        End If
    End Sub
    ''' <summary>
    ''' Legge il contenuto di un file XML e lo carica in un datatable
    ''' </summary>
    ''' <param name="dtTables"></param>
    ''' <param name="XmlFileName"></param>
    ''' <remarks></remarks>
    Sub FastOpenXml(ByRef dtTables As List(Of DataTable), XmlFileName As String)
        ' 2 possibili cause per il cui può necessitare una modifica dei dati nel file XML:
        ' 1) Quando un campo è stato rinominato devo correggerlo manualmente e ricominciare l'import.
        ' 2) Quando si trovano DataField sbagliati correggendoli non funziona, quindi, devo correggere manualmente
        '    e ricominciare l'import.

        Dim i As Integer = 1
        ' Unnamed tables are named Table plus their 1-based position, because row elements are
        ' matched to tables by name. The counter advances for every table, named or not, so in
        ' [Libri, unnamed] the second table becomes Table2. The class-name correction then runs
        ' before parsing, so the reader sees the updated names.
        For Each dtTable In dtTables
            If dtTable.TableName.Length = 0 Then
                dtTable.TableName = "Table" & i.ToString.Trim
            End If
            i += 1
        Next

        'Correzione di alcuni campi rinominati
        If FunzioniFiles.File.TestaEsistenza(XmlFileName) Then AllineaClassi(XmlFileName)

        Dim strTableName As String = String.Empty
        Dim objNewRow As DataRow
        'Se il file è vuoto l'XMLTextReader lo considera ben formato e genera un'eccezione
        Dim WellFormed As Boolean = True
        ' A trial load into an XmlDocument decides whether to parse at all. A missing or malformed
        ' file sets WellFormed to False, and the tables are left untouched. Setting XmlResolver to
        ' Nothing on both readers stops them from resolving external DTDs or entities.
        Try
            Dim doc As New XmlDocument
            doc.XmlResolver = Nothing
            doc.Load(XmlFileName)
        Catch ex As Exception
            WellFormed = False
        End Try
        If WellFormed Then
            Dim rd As New XmlTextReader(XmlFileName)
            rd.XmlResolver = Nothing
            Dim strType As XmlNodeType
            ' Children of the root element, at depth 1, are rows, and their children, at depth 2,
            ' are fields. Anything deeper is consumed whole by the list and object branches
            ' through ReadInnerXml.
            rd.MoveToContent()
            Dim IsCampo As Boolean
            Do While rd.Read
                '
                strType = rd.NodeType
                If strType = XmlNodeType.Element Then
                    IsCampo = True
                    ' A depth-1 element starts a new row in the first table whose name matches,
                    ' ignoring case. strTableName is then set to the element name whether or not a
                    ' table matched. The fields of an unknown element therefore fail the
                    ' table-name test below against the previous row and are skipped.
                    If rd.Depth = 1 Then 'Creo una nuova riga
                        For Each dtTable In dtTables
                            If rd.Name.ToLower = dtTable.TableName.ToLower Then
                                objNewRow = dtTable.Rows.Add
                                strTableName = dtTable.TableName.ToLower
                                IsCampo = False
                                Exit For
                            End If
                        Next
                        strTableName = rd.Name.ToLower
                    End If
                    '
                    If IsCampo AndAlso objNewRow IsNot Nothing AndAlso objNewRow.Table.TableName.ToLower = strTableName Then
                        ' IsCampo is False for the row element itself, so only its children are
                        ' read as fields. Only columns the table already has are filled, and
                        ' elements without a column are ignored.
                        Dim strField As String = rd.Name
                        Try
                            If objNewRow.Table.Columns.Contains(strField) Then
                                ' The column's declared type chooses the parser. Any exception
                                ' while reading one field is swallowed, which leaves that cell at
                                ' its default and moves on to the next element.
                                Select Case objNewRow.Table.Columns(strField).DataType

                                    Case GetType(String)
                                        objNewRow(strField) = rd.ReadElementContentAsString

                                    ' The inner XML is cut at each closing string tag, and the
                                    ' text after the opening tag is kept.
                                    ' "<string>a</string><string>b</string>" yields [a, b].
                                    Case GetType(List(Of String))
                                        Dim ListStr As New List(Of String)
                                        Dim strTest As String = rd.ReadInnerXml
                                        While strTest.Length > 0
                                            Dim strElem As String = strTest.Substring(0, strTest.IndexOf("</string>")).Trim
                                            ListStr.Add(strElem.Substring(strElem.IndexOf("<string>") + 8).Trim)
                                            strTest = strTest.Substring(strTest.IndexOf("</string>") + 9).Trim
                                        End While
                                        objNewRow(strField) = ListStr

                                    ' Long columns are read with ReadElementContentAsInt as well.
                                    ' A value outside the Int32 range throws, and the cell keeps
                                    ' its default.
                                    Case GetType(Integer), GetType(Long)
                                        objNewRow(strField) = rd.ReadElementContentAsInt

                                    ' Int elements are read the same way:
                                    ' "<int>4</int><int>9</int>" yields [4, 9]. A non-numeric item
                                    ' makes Integer.Parse throw, and the whole field is skipped.
                                    Case GetType(List(Of Integer))
                                        Dim ListaInt As New List(Of Integer)
                                        Dim strTest As String = rd.ReadInnerXml
                                        While strTest.Length > 0
                                            Dim strElem As String = strTest.Substring(0, strTest.IndexOf("</int>")).Trim
                                            ListaInt.Add(Integer.Parse(strElem.Substring(strElem.IndexOf("<int>") + 5).Trim))
                                            strTest = strTest.Substring(strTest.IndexOf("</int>") + 6).Trim
                                        End While
                                        objNewRow(strField) = ListaInt

                                    ' CDate parses with the current culture's rules, so the stored
                                    ' text must be in a form that culture accepts.
                                    Case GetType(Date), GetType(DateTime)
                                        objNewRow(strField) = CDate(rd.ReadElementContentAsString)

                                    ' Comma or point is taken as the decimal separator whatever
                                    ' the culture. "12,5" gives 12 + 5/10 = 12.5, "3.25" gives 3 +
                                    ' 25/100 = 3.25, "-12,5" gives -12 - 5/10 = -12.5, and empty
                                    ' text gives 0.
                                    Case GetType(Double), GetType(Single)
                                        Dim strImporto As String = String.Empty
                                        Try
                                            ' ReadElementString(strField) requires the current
                                            ' element to carry that name, which holds because
                                            ' strField was taken from rd.Name.
                                            strImporto = rd.ReadElementString(strField)
                                            If strImporto.Trim.Length = 0 Then
                                                objNewRow(strField) = 0
                                            Else
                                                Dim strIntero As String = String.Empty
                                                Dim strDecimali As String = String.Empty
                                                If strImporto.Contains(",") Then
                                                    strIntero = strImporto.Split(CChar(","))(0).Trim
                                                    strDecimali = strImporto.Split(CChar(","))(1).Trim
                                                ElseIf strImporto.Contains(".") Then
                                                    strIntero = strImporto.Split(CChar("."))(0)
                                                    strDecimali = strImporto.Split(CChar("."))(1)
                                                ElseIf strImporto.Length > 0 Then
                                                    strIntero = strImporto
                                                End If
                                                If strIntero.Length > 0 Then
                                                    objNewRow(strField) = Double.Parse(strIntero)
                                                Else
                                                    objNewRow(strField) = 0
                                                End If
                                                If strDecimali.Length > 0 Then
                                                    objNewRow(strField) = CDbl(objNewRow(strField)) + If(strIntero.StartsWith("-"), -1, 1) * Double.Parse(strDecimali) / Math.Pow(10, strDecimali.Length)
                                                End If
                                            End If
                                        Catch ex As Exception
                                        End Try

                                    ' CBool accepts True or False text in any letter case, as well
                                    ' as numeric text, where 0 gives False and any other number
                                    ' gives True.
                                    Case GetType(Boolean)
                                        objNewRow(strField) = CBool(rd.ReadElementContentAsString)

                                    ' Columns of any other type get the raw inner XML through
                                    ' GetClassValues. An element with no content leaves the cell
                                    ' untouched.
                                    Case Else 'Field Object, tipo Struct o Class
                                        Dim strValues As String = rd.ReadInnerXml
                                        If strValues.Length > 0 Then
                                            GetClassValues(objNewRow, strField, strValues)
                                        End If

                                End Select
                            End If
                        Catch ex As Exception
                            'Errore in lettura del file
                        End Try
                    End If
                End If
            Loop
            '
            rd.Close()
        End If
    End Sub
    ''' <summary>
    ''' Receives the row, the field name and the raw inner XML of one field from FastOpenXml. It
    ''' starts by creating an instance of the column's declared type through
    ''' Activator.CreateInstance, which needs a public parameterless constructor.
    ''' </summary>
    Private Sub GetClassValues(TableRow As DataRow, fieldName As String, strValues As String)
        Dim newObj As Object
        Dim coll As Object = Activator.CreateInstance(TableRow.Table.Columns(fieldName).DataType)
        Dim colltype As Type = Nothing
        ' *************************************************************************************
        ' E se l'oggetto non avesse una Generic.List della classe specifica?
        ' Cosa verrebbe assegnato?
        ' E' necessario trovare una soluzione per questi oggetti.
        ' *************************************************************************************
        If colltype IsNot Nothing Then
            Dim nomeClasse As String = colltype.Name.ToLower
            While strValues.Length > 0
                Dim intIndiceStart As Integer = strValues.ToLower.IndexOf("<" & nomeClasse & ">")
                Dim intIndiceEnd As Integer = strValues.ToLower.IndexOf("</" & nomeClasse & ">")
                If intIndiceStart > -1 Then
                    Dim strTemp As String = strValues.Substring(intIndiceStart + nomeClasse.Length + 2, intIndiceEnd - intIndiceStart - nomeClasse.Length - 2).Trim
                    '
                    newObj = Activator.CreateInstance(colltype)
                    Dim Members() As System.Reflection.PropertyInfo = colltype.GetProperties()
                    For Each fld As System.Reflection.PropertyInfo In Members
                        Dim fldName As String = fld.Name.ToLower
                        Dim intIndFldStart As Integer = strTemp.ToLower.IndexOf("<" & fldName & ">")
                        Dim intIndFldEnd As Integer = strTemp.ToLower.IndexOf("</" & fldName & ">")
                        If intIndFldStart > -1 Then
                            Dim strValore As String = strTemp.Substring(intIndFldStart + fldName.Length + 2, intIndFldEnd - intIndFldStart - fldName.Length - 2).Trim
                            '
                            If fld.PropertyType Is GetType(Double) OrElse fld.PropertyType Is GetType(Single) Then
                                Try
                                    If strValore.Trim.Length = 0 Then
                                        fld.SetValue(newObj, 0) 'importo zero
                                        Continue For
                                    End If
                                    Dim strIntero As String = String.Empty
                                    Dim strDecimali As String = String.Empty
                                    If strValore.Contains(",") Then
                                        strIntero = strValore.Split(CChar(","))(0).Trim
                                        strDecimali = strValore.Split(CChar(","))(1).Trim
                                    ElseIf strValore.Contains(".") Then
                                        strIntero = strValore.Split(CChar("."))(0)
                                        strDecimali = strValore.Split(CChar("."))(1)
                                    ElseIf strValore.Length > 0 Then
                                        strIntero = strValore
                                    End If
                                    Dim dblImporto As Double = 0
                                    If strIntero.Length > 0 Then
                                        dblImporto = Double.Parse(strIntero)
                                    End If
                                    If strDecimali.Length > 0 Then
                                        If dblImporto >= 0 Then
                                            dblImporto += Double.Parse(strDecimali) / Math.Pow(10, strDecimali.Length)
                                        Else
                                            dblImporto -= Double.Parse(strDecimali) / Math.Pow(10, strDecimali.Length)
                                        End If
                                    End If
                                    '
                                    fld.SetValue(newObj, dblImporto)
                                Catch ex As Exception
                                End Try
                                '
                            Else
                                fld.SetValue(newObj, Convert.ChangeType(strTemp.Substring(intIndFldStart + fldName.Length + 2, intIndFldEnd - intIndFldStart - fldName.Length - 2).Trim, fld.PropertyType))
                            End If
                        End If
                    Next
                    '
                    coll.Add(Convert.ChangeType(newObj, colltype))
                    '
                    strValues = strValues.Substring(intIndiceEnd + nomeClasse.Length + 3).Trim
                Else
                    strValues = String.Empty
                End If
            End While
            '
            TableRow(fieldName) = coll
        End If
    End Sub


    ''' <summary>
    ''' The help page depends only on the user's language, matched exactly. Values other than
    ''' ITALIANO and ENGLISH open nothing.
    ''' </summary>
    Sub Help_Avvia(strTopic As String)
        '
        Select Case CurrentOptions.LinguaUtente
            Case "ITALIANO"
                Help.ShowHelp(Nothing, "https://www.catalogsoftware.example/it/software-catalogazione-libri-quadri-collezioni-ricette-monete/help/")
            Case "ENGLISH"
                Help.ShowHelp(Nothing, "https://www.catalogsoftware.example/inventory-software-collections-management/help/")
        End Select
    End Sub

    ''' <summary>
    ''' Applies the standard window look. A SpreadsheetGear WorkbookDesigner opens maximized with a
    ''' fixed dialog border. Any other Form is cast to MyForm with DirectCast, so it must be a
    ''' MyForm or the cast throws. Objects that are not forms are left unchanged.
    ''' </summary>
    Sub DefinizioneObjStd(obj As Object, Optional TipoOggetto As String = "")
        If TypeOf obj Is WorkbookDesigner Then
            With DirectCast(obj, WorkbookDesigner)
                .Text = "Excel Export"
                .Font = MyObjDefinition.FontStd.Form
                .FormBorderStyle = FormBorderStyle.FixedDialog
                .ShowIcon = False
                .MaximizeBox = True
                .MinimizeBox = True
                .BackgroundImageLayout = ImageLayout.Stretch
                .WindowState = FormWindowState.Maximized
            End With

        ElseIf TypeOf obj Is Form Then
            With DirectCast(obj, MyForm)
                .FormBorderStyle = FormBorderStyle.Sizable
                .ShowIcon = False
                .MaximizeBox = False
                .MinimizeBox = True
                .KeyPreview = True 'Used for doubleckick event for MyDataGrid
                .BackgroundImageLayout = ImageLayout.Stretch
            End With

        End If
    End Sub

    ''' <summary>
    ''' Entry point for a whole form. Each positionable control is registered by PosizioneRiga and
    ''' PosizioneColonna and styled through ConfigurazioneStandardSingleObj, and containers lay out
    ''' their own children first, so their final size is known before PositioningObjects places the
    ''' top level. VB array bounds are inclusive, so the arrays hold 51 row slots and 21 column
    ''' slots.
    ''' </summary>
    Sub ConfigurazioneStandardOggetti(ActiveForm As Control, Optional RigaDB As Object = Nothing)
        'Funzione che deve configurare gli oggetti del form passato come paramtro
        'Es: Path immagini, Fonts, gestione del DefaultValue
        Dim collControlsPosRiga(50) As List(Of Control) '50 rappresenta il numero di righe definite nel database degli oggetti
        Dim collControlsPosColonna(20) As List(Of Control) '20 rappresenta il numero di colonne definite nel database degli oggetti
        '
        For Each objControl As Control In ActiveForm.Controls
            ' Each class is tested on its own because PosizioneRiga and PosizioneColonna are read
            ' through each custom type rather than through Control.
            If TypeOf objControl Is MyLabel Then
                With DirectCast(objControl, MyLabel)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyLinkLabel Then
                With DirectCast(objControl, MyLinkLabel)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyLink_NoData Then
                With DirectCast(objControl, MyLink_NoData)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)


            ElseIf TypeOf objControl Is MyTextBox Then
                With DirectCast(objControl, MyTextBox)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyTextEditor Then
                With DirectCast(objControl, MyTextEditor)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyNumericBox Then
                With DirectCast(objControl, MyNumericBox)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyComboBox Then
                With DirectCast(objControl, MyComboBox)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyComboBoxPartialSearch Then
                With DirectCast(objControl, MyComboBoxPartialSearch)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyTreeViewCheck Then
                With DirectCast(objControl, MyTreeViewCheck)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyDateBox Then
                With DirectCast(objControl, MyDateBox)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyCheckBox Then
                With DirectCast(objControl, MyCheckBox)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyDataGrid Then
                With DirectCast(objControl, MyDataGrid)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyDataGrid_New Then
                With DirectCast(objControl, MyDataGrid_New)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyRadioButton Then
                With DirectCast(objControl, MyRadioButton)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyButton Then
                With DirectCast(objControl, MyButton)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyButtonNew Then
                With DirectCast(objControl, MyButtonNew)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyButtonColor Then
                With DirectCast(objControl, MyButtonColor)
                    PositioningCollections(objControl, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyMenu Then
                ' Menus, toolbars and bubble bars are styled and localized but never enter the row
                ' or column lists, so the layout pass does not move them.
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyToolBar Then
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyBubbleBar Then
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)


            ElseIf TypeOf objControl Is MyMonthCalendar Then
                ' Calendars and containers get a row but column 0. They are stacked vertically but
                ' never moved by the column pass, which leaves them at the left offset set in
                ' ConfigurazioneStandardSingleObj.
                With DirectCast(objControl, MyMonthCalendar)
                    PositioningCollections(objControl, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyPanel Then
                With DirectCast(objControl, MyPanel)
                    PositioningCollections(objControl, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)
                ' The panel's children are laid out in the panel's own coordinates, and the panel
                ' grows to fit them, before the top-level rows measure its height.
                ConfigurazioneStandardOggettiChild(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyPanelScrollable Then
                With DirectCast(objControl, MyPanelScrollable)
                    PositioningCollections(objControl, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)
                ConfigurazioneStandardOggettiChild(ActiveForm, objControl, RigaDB)

            ElseIf TypeOf objControl Is MyTabControl Then
                With DirectCast(objControl, MyTabControl)
                    PositioningCollections(objControl, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objControl, RigaDB)
                '
                For Each objTab As MyTabControlPage In DirectCast(objControl, MyTabControl).Controls
                    ' This loop casts every child to MyTabControlPage, so a MyTabControl must
                    ' contain only pages.
                    ConfigurazioneStandardOggettiChild(ActiveForm, objTab, RigaDB)
                Next
                'Per mantenere la dimensione di ogni singolo tab
                Dim maxHWindow, maxWWindow As Integer
                maxHWindow = 0
                maxWWindow = 0
                ' Each page is laid out again, and the tab control takes the largest page height
                ' and the largest page width. With pages 300 wide by 200 high and 250 wide by 260
                ' high, it becomes 300 wide and 260 high.
                For Each objTab As Control In DirectCast(objControl, MyTabControl).Controls
                    ConfigurazioneStandardOggettiChild(ActiveForm, objTab, RigaDB)
                    maxHWindow = Math.Max(maxHWindow, (objTab.Height))
                    maxWWindow = Math.Max(maxWWindow, objTab.Width)
                Next
                '
                With DirectCast(objControl, MyTabControl)
                    .Height = maxHWindow
                    .Width = maxWWindow
                End With
            End If
        Next
        '
        PositioningObjects(ActiveForm, collControlsPosRiga, collControlsPosColonna)
    End Sub

    ''' <summary>
    ''' Places the collected controls: rows from top to bottom, each control centred vertically in
    ''' its row, then columns from left to right, each control aligned to the column's left edge.
    ''' Both passes stop at the first empty slot, so positions must run from 1 without gaps;
    ''' otherwise later rows and columns keep their old coordinates.
    ''' </summary>
    Sub PositioningObjects(ActiveForm As Control, collControlsPosRiga() As List(Of Control), collControlsPosColonna() As List(Of Control))
        Dim maxTop As Integer
        Dim maxH As Integer

        ' Default gaps are 1% of the monitor size. A form between 40% and 80% of the monitor uses
        ' 1.2% of its own size instead. With a 1080-pixel monitor and a 600-pixel form, 600 lies
        ' between 432 and 864, so IntSpaceV = CInt(7.2) = 7.
        Dim IntSpaceV As Integer = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)
        If ActiveForm.Height > CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.4) AndAlso ActiveForm.Height < CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.8) Then
            IntSpaceV = CInt(ActiveForm.Height * 0.012) 'Circa 0.01
        End If

        Dim IntSpaceH As Integer = CInt(ActiveScreen.ActiveMonitor.Bounds.Width * 0.01)
        If ActiveForm.Width > CInt(ActiveScreen.ActiveMonitor.Bounds.Width * 0.4) AndAlso ActiveForm.Width < CInt(ActiveScreen.ActiveMonitor.Bounds.Width * 0.8) Then
            IntSpaceH = CInt(ActiveForm.Width * 0.012) 'Circa 0.01
        End If
        '
        If collControlsPosRiga(0) Is Nothing OrElse TypeOf collControlsPosRiga(0)(0).Parent Is MyForm Then
            maxTop = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.07)
        Else
            maxTop = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)
        End If
        maxH = 0
        ' Layout directly on a MyForm, or with no row 1, starts 7% of the monitor height down (76
        ' pixels on a 1080 monitor). The row gap narrows as more rows are used: row 26 present
        ' gives 0.4%, row 21 0.5%, row 16 0.6%, row 11 0.8%. Indices 25, 20, 15 and 10 are those
        ' rows, because slot 0 holds row 1.
        If collControlsPosRiga(0) Is Nothing OrElse TypeOf collControlsPosRiga(0)(0).Parent Is MyForm Then
            maxTop = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.07)
            If collControlsPosRiga(25) IsNot Nothing Then
                IntSpaceV = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.004) 'Circa 0.0375756 - maxH 1233 --> 27 celle = 0.046116 per 1367-1333=34
            ElseIf collControlsPosRiga(20) IsNot Nothing Then
                IntSpaceV = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.005)
            ElseIf collControlsPosRiga(15) IsNot Nothing Then
                IntSpaceV = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.006)
            ElseIf collControlsPosRiga(10) IsNot Nothing Then
                IntSpaceV = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.008) 'Circa 0.0333
            End If
        Else
            ' Inside another container everything scales with that container. Rows start at 2% of
            ' its height, the row gap is 1% or less by the same row thresholds, and the column gap
            ' is 1% of its width. A 500-pixel panel with 12 rows gets a gap of CInt(4) = 4.
            maxTop = CInt(ActiveForm.Height * 0.02)
            IntSpaceV = CInt(ActiveForm.Height * 0.01) '1% della misura di riferimento
            If collControlsPosRiga(25) IsNot Nothing Then
                IntSpaceV = CInt(ActiveForm.Height * 0.004)
            ElseIf collControlsPosRiga(20) IsNot Nothing Then
                IntSpaceV = CInt(ActiveForm.Height * 0.005)
            ElseIf collControlsPosRiga(15) IsNot Nothing Then
                IntSpaceV = CInt(ActiveForm.Height * 0.006)
            ElseIf collControlsPosRiga(10) IsNot Nothing Then
                IntSpaceV = CInt(ActiveForm.Height * 0.008)
            End If
            IntSpaceH = CInt(ActiveForm.Width * 0.01) '1% della misura di riferimento
        End If
        '
        Dim maxW As Integer
        ' Row height is the tallest control plus an extra added only by the control that sets the
        ' new maximum. A grid adds 1.5 gaps, a date box one gap, and a panel 0.8 gaps, or 0.4 when
        ' tagged NOBORDER, or minus 0.2 when tagged NOBORDER-SPACEMIN.
        For Each objList In collControlsPosRiga
            If objList Is Nothing Then Exit For
            For Each objCtrl As Control In objList
                With objCtrl
                    'Recupero l'altezza di riga
                    If .Height > maxH Then
                        maxH = .Height
                        '
                        If TypeOf objCtrl Is MyDataGrid Then
                            maxH += CInt(IntSpaceV * 1.5)
                        ElseIf TypeOf objCtrl Is MyPanel Then
                            ' Tag.ToString requires a Tag on any MyPanel that becomes the tallest
                            ' control of its row; with Nothing the call throws.
                            If objCtrl.Tag.ToString = "NOBORDER-SPACEMIN" Then
                                maxH -= CInt(IntSpaceV * 0.2)
                            ElseIf objCtrl.Tag.ToString = "NOBORDER" Then
                                maxH += CInt(IntSpaceV * 0.4)
                            Else
                                maxH += CInt(IntSpaceV * 0.8)
                            End If
                        ElseIf TypeOf objCtrl Is MyDateBox Then
                            maxH += IntSpaceV
                        End If
                    End If
                End With
            Next
            '
            'Posizionamento sulla riga
            For Each objCtrl As Control In objList
                With objCtrl
                    ' Centring example: with maxTop 76, a row 40 high and a control 20 high, Top =
                    ' 76 + (40 - 20) / 2 = 86.
                    .Top = CInt(maxTop + (maxH - .Height) / 2)
                End With
                If TypeOf objCtrl Is MyPanel OrElse TypeOf objCtrl Is MyPanelScrollable Then
                    If objCtrl.Text.Length > 0 Then
                        objCtrl.Top -= IntSpaceV
                    End If
                End If
            Next
            '
            maxTop += CInt(maxH + IntSpaceV / 2)
            ' The next row starts below this one plus half a gap. maxH is reset so each row
            ' measures only its own controls.
            maxH = 0
        Next
        '
        For Each objList In collControlsPosColonna
            If objList Is Nothing Then Exit For
            'Posizionamento sulla colonna
            For Each objCtrl As Control In objList
                With objCtrl
                    .Left = IntSpaceH
                    ' Grids are left out of the column width, so a wide grid does not push the
                    ' next column to the right. Every control in the column gets the same left
                    ' edge.
                    If Not TypeOf objCtrl Is MyDataGrid AndAlso .Width > maxW Then
                        maxW = .Width
                    End If
                End With
            Next
            '
            If TypeOf ActiveForm Is MyForm Then
                ' The next column starts after the widest control plus 2% of the monitor width on
                ' a MyForm, or 3% of the container width elsewhere. With a 1920 monitor, a first
                ' edge of 19 and a widest control of 180, the next edge is 19 + 180 + 38 = 237.
                IntSpaceH += maxW + CInt(ActiveScreen.ActiveMonitor.Bounds.Width * 0.02)
            Else
                IntSpaceH += maxW + CInt(ActiveForm.Width * 0.03)
            End If
            maxW = 0
        Next
    End Sub

    ''' <summary>
    ''' Lays out the children of one container in its own coordinates and grows the container to fit
    ''' them. Nested containers recurse first, so their sizes are final before this level measures
    ''' its rows. Gaps here are fixed fractions of the monitor height, and the arrays are local, so
    ''' each container numbers its own rows and columns from 1.
    ''' </summary>
    Sub ConfigurazioneStandardOggettiChild(ActiveForm As Control, objControl As Control, Optional RigaDB As Object = Nothing, Optional FormResizedPerc As Integer = 0)
        Dim collControlsPosRiga(50) As List(Of Control) '50 rappresenta il numero di righe definite nel database degli oggetti
        Dim collControlsPosColonna(20) As List(Of Control) '20 rappresenta il numero di colonne definite nel database degli oggetti
        '
        Dim ctrlTemp As New Control
        If TypeOf objControl Is MyPanel Then
            ctrlTemp = DirectCast(objControl, MyPanel)
        ElseIf TypeOf objControl Is MyPanelScrollable Then
            ' A scrollable panel keeps its children in the inner container at Controls(0), so that
            ' container is the one walked.
            ctrlTemp = DirectCast(DirectCast(objControl, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
        ElseIf TypeOf objControl Is DevComponents.DotNetBar.SuperTabControlPanel Then
            ctrlTemp = DirectCast(objControl, DevComponents.DotNetBar.SuperTabControlPanel)
        ElseIf TypeOf objControl Is MyTabControlPage Then
            ctrlTemp = DirectCast(objControl, MyTabControlPage)
        End If
        '
        For Each objChild As Control In ctrlTemp.Controls
            If TypeOf objChild Is MyLabel Then
                With DirectCast(objChild, MyLabel)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyLinkLabel Then
                With DirectCast(objChild, MyLinkLabel)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyLink_NoData Then
                With DirectCast(objChild, MyLink_NoData)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyTextBox Then
                With DirectCast(objChild, MyTextBox)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyTextEditor Then
                With DirectCast(objChild, MyTextEditor)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyNumericBox Then
                With DirectCast(objChild, MyNumericBox)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyComboBox Then
                With DirectCast(objChild, MyComboBox)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyComboBoxPartialSearch Then
                With DirectCast(objChild, MyComboBoxPartialSearch)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyTreeViewCheck Then
                With DirectCast(objChild, MyTreeViewCheck)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyDateBox Then
                With DirectCast(objChild, MyDateBox)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyCheckBox Then
                With DirectCast(objChild, MyCheckBox)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyRadioButton Then
                With DirectCast(objChild, MyRadioButton)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyButton Then
                With DirectCast(objChild, MyButton)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyButtonNew Then
                With DirectCast(objChild, MyButtonNew)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyButtonColor Then
                With DirectCast(objChild, MyButtonColor)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyDataGrid Then
                With DirectCast(objChild, MyDataGrid)
                    PositioningCollections(objChild, .PosizioneRiga, .PosizioneColonna, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)

            '
            ElseIf TypeOf objChild Is MyPanel Then
                With DirectCast(objChild, MyPanel)
                    ' A panel whose group box frame is hidden and which has no Tag is marked
                    ' NOBORDER. PositioningObjects reads that tag to give the panel a smaller row
                    ' extra.
                    If .GroupBoxElement.Visibility = Telerik.WinControls.ElementVisibility.Hidden AndAlso .Tag Is Nothing Then
                        .Tag = "NOBORDER"
                    End If
                    PositioningCollections(objChild, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)
                ConfigurazioneStandardOggettiChild(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyPanelScrollable Then
                With DirectCast(objChild, MyPanelScrollable)
                    PositioningCollections(objChild, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)
                ConfigurazioneStandardOggettiChild(ActiveForm, objChild, RigaDB, FormResizedPerc)
                '
                'Modifica per gestire tabcontrol all'interno di un panel
            ElseIf TypeOf objChild Is MyTabControl OrElse TypeOf objChild Is DevComponents.DotNetBar.SuperTabControlPanel Then
                ' Only a tab control has a row; a SuperTabControlPanel just lays out its children.
                If TypeOf objChild Is MyTabControl Then
                    With DirectCast(objChild, MyTabControl)
                        PositioningCollections(objChild, .PosizioneRiga, 0, collControlsPosRiga, collControlsPosColonna)
                    End With
                End If
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)
                ConfigurazioneStandardOggettiChild(ActiveForm, objChild, RigaDB, FormResizedPerc)

            ElseIf TypeOf objChild Is MyTabControlPage Then
                With DirectCast(objChild, MyTabControlPage)
                    'TabControlPage non ha le stesse proprietà di PosizioneRiga e Colonna
                    'non sono in grado di posizionare in automatico, se mi servirà lo farò manualmente
                    PositioningCollections(objChild, 0, 0, collControlsPosRiga, collControlsPosColonna)
                End With
                ConfigurazioneStandardSingleObj(ActiveForm, objChild, RigaDB, FormResizedPerc)
                ConfigurazioneStandardOggettiChild(ActiveForm, objChild, RigaDB, FormResizedPerc)

            End If
        Next
        '
        Dim maxWFin As Integer = 0
        Dim maxHFin As Integer = 0
        ' Rows start 0.5% of the monitor height from the top. In a captioned panel the first row
        ' is at least 2% high, which leaves room for the caption. On a 1080 monitor those are 5
        ' and 22 pixels.
        Dim maxTop As Integer = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.005)
        Dim maxH As Integer = 0
        If TypeOf objControl Is MyPanel AndAlso objControl.Text.Length > 0 Then
            maxH = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.02)
        End If
        '
        For Each objList In collControlsPosRiga
            If objList Is Nothing Then Exit For
            For Each objCtrl As Control In objList
                With objCtrl
                    'Recupero l'altezza di riga
                    If .Height > maxH Then
                        maxH = .Height
                        '
                        If TypeOf objCtrl Is MyDataGrid Then
                            ' Only the control that sets the new maximum adds its extra: 1% of the
                            ' monitor height for a grid and 2% for a date box.
                            maxH += CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)
                        ElseIf TypeOf objCtrl Is MyDateBox Then
                            maxH += CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.02)
                        End If
                    End If
                End With
            Next
            '
            'Posizionamento sulla riga
            For Each objCtrl As Control In objList
                With objCtrl
                    ' Combo boxes sit a quarter percent of the monitor height lower than other
                    ' controls. With a 30-pixel row, a 20-pixel combo and a 1080 monitor, Top =
                    ' maxTop + (10 + 5.4) / 2, which rounds to maxTop + 8.
                    If TypeOf objCtrl Is MyComboBox OrElse TypeOf objCtrl Is MyComboBoxPartialSearch Then
                        .Top = CInt(maxTop + ((maxH - .Height) + (ActiveScreen.ActiveMonitor.Bounds.Height * 0.005)) / 2)
                    Else
                        .Top = CInt(maxTop + (maxH - .Height) / 2)
                    End If
                    ' maxHFin tracks the lowest bottom edge of any placed control, and the
                    ' container height is later fitted to it.
                    If .Top + .Height > maxHFin Then
                        maxHFin = .Top + .Height
                    End If
                End With
            Next
            '
            maxTop += maxH + CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.008)
            ' Rows are separated by 0.8% of the monitor height, so 9 pixels on a 1080 monitor.
            maxH = 0
        Next
        '
        Dim maxLeft, maxW, intSpaceH, intMargine As Integer
        ' Inside a MyForm, the first column and each column gap are 0.5% of the monitor width, and
        ' the margin is 2% of the monitor height. Elsewhere the same steps follow the outer
        ' control's width and height.
        If TypeOf ActiveForm Is MyForm Then
            maxLeft = CInt(ActiveScreen.ActiveMonitor.Bounds.Width * 0.005)
            intMargine = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.02)
        Else
            maxLeft = CInt(ActiveForm.Width * 0.01) '1% della misura di riferimento
            intMargine = CInt(ActiveForm.Height * 0.02)
        End If
        '
        maxW = 0
        intSpaceH = maxLeft
        For Each objList In collControlsPosColonna
            If objList Is Nothing Then Exit For
            'Posizionamento sulla colonna
            For Each objCtrl As Control In objList
                With objCtrl
                    .Left = maxLeft
                    ' Grids don't widen the column, but maxWFin still counts them, so the
                    ' container grows to the rightmost edge, grid included.
                    If Not TypeOf objCtrl Is MyDataGrid AndAlso .Width > maxW Then
                        maxW = .Width
                    End If
                    If .Left + .Width > maxWFin Then
                        maxWFin = .Left + .Width
                    End If
                End With
            Next
            '
            maxLeft += maxW + intSpaceH
            maxW = 0
        Next
        '
        objControl.Height = Math.Max(objControl.Height, maxHFin + intMargine)
        ' Width, like the height set just before, never shrinks: Math.Max keeps a larger designer
        ' size and only grows to the content plus the margin.
        objControl.Width = Math.Max(objControl.Width, maxWFin + intMargine)
        ' A captioned panel then gets one more margin of height. With maxHFin 300 and a 22-pixel
        ' margin, a panel shorter than 322 becomes 322 and then 344.
        If TypeOf objControl Is MyPanel AndAlso objControl.Text.Length > 0 Then
            With objControl
                .Height += intMargine
            End With
        End If
        '
        If FormResizedPerc > 0 Then
            ' With a positive resize percentage, the same row and column lists are also placed
            ' with the outer form's spacing rules through PositioningObjects.
            PositioningObjects(ActiveForm, collControlsPosRiga, collControlsPosColonna)
        End If
    End Sub

    ''' <summary>
    ''' Slot n - 1 holds position n, so row 1 is index 0. A position of 0 or less keeps the control
    ''' out of that pass. Rows beyond the array length are dropped silently, while columns are not
    ''' range-checked, so a column above 21 makes the indexing throw.
    ''' </summary>
    Private Sub PositioningCollections(objControl As Control, PosizioneRiga As Integer, PosizioneColonna As Integer, collControlsPosRiga() As List(Of Control), collControlsPosColonna() As List(Of Control))
        If PosizioneRiga > 0 AndAlso collControlsPosRiga.Length >= PosizioneRiga Then
            ' Lists are created on first use, so an unused position stays Nothing, and the layout
            ' passes read Nothing as the end of the list.
            If collControlsPosRiga(PosizioneRiga - 1) Is Nothing Then
                collControlsPosRiga(PosizioneRiga - 1) = New List(Of Control)
            End If
            collControlsPosRiga(PosizioneRiga - 1).Add(objControl)
        End If
        If PosizioneColonna > 0 Then
            If collControlsPosColonna(PosizioneColonna - 1) Is Nothing Then
                collControlsPosColonna(PosizioneColonna - 1) = New List(Of Control)
            End If
            collControlsPosColonna(PosizioneColonna - 1).Add(objControl)
        End If
    End Sub

    ''' <summary>
    ''' Styles, localizes and fills one control. FormResizedPerc picks a scale for fonts and sizes,
    ''' and DataField links a control to a RigaDB column. RigaDB is late-bound, so any object with
    ''' an Item indexer by field name can be passed.
    ''' </summary>
    Sub ConfigurazioneStandardSingleObj(ActiveForm As Control, objControl As Control, Optional RigaDB As Object = Nothing, Optional FormResizedPerc As Integer = 0)
        Dim FormResized As Double = 1
        ' Cases are tried in order. 60 matches the first case and gives 0.6, 40 gives 0.75, 20
        ' gives 0.9, -20 gives 1.1 and -30 gives 1.2. Values from -15 to 15 keep 1.
        Select Case FormResizedPerc
            Case Is > 50
                FormResized = 0.6
            Case Is > 30
                FormResized = 0.75
            Case Is > 15
                FormResized = 0.9
            Case Is < -25
                FormResized = 1.2
            Case Is < -15
                FormResized = 1.1
        End Select
        '
        If TypeOf objControl Is MyBubbleBar Then
            With DirectCast(objControl, MyBubbleBar)
                ' The tooltip size is scaled from the stored original size rather than the current
                ' one, so repeated calls don't compound.
                .ToolTip.Width = CInt(.OriginalWidth * FormResized)
                .ToolTip.Height = CInt(.OriginalHeight * FormResized)
            End With

        ElseIf TypeOf objControl Is DevComponents.DotNetBar.BubbleBar Then
            With DirectCast(objControl, DevComponents.DotNetBar.BubbleBar)
                .TooltipFont = New Font(MyObjDefinition.FontStd.Form.Name, CSng(MyObjDefinition.FontStd.Form.Size * FormResized), MyObjDefinition.FontStd.Form.Style, MyObjDefinition.FontStd.Form.Unit)
                ' Images are 36 and 48 pixels at scale 1. At 0.75 they become 27 and 36, and the
                ' bar's height follows the large size.
                .ImageSizeNormal = New Size(CInt(CSng(36 * FormResized)), CInt(CSng(36 * FormResized)))
                .ImageSizeLarge = New Size(CInt(CSng(48 * FormResized)), CInt(CSng(48 * FormResized)))
                .Height = .ImageSizeLarge.Height
            End With


        ElseIf TypeOf objControl Is MyLabel Then
            Dim maxH As Integer
            With DirectCast(objControl, MyLabel)
                ' Fonts are rebuilt from OriginalFont on every call. A label scaled to 0.9 and
                ' later set back to 1 therefore returns to its designer size.
                .Font = New Font(.OriginalFont.Name, CSng(.OriginalFont.Size * FormResized), .OriginalFont.Style, .OriginalFont.Unit)
                ' A caption already set in the designer is kept. Only an empty label with an index
                ' takes the localized text.
                If .IndiceDescrizione > 0 AndAlso .Text.Length = 0 Then
                    .Text = DescrizioniInLingua.Item(.IndiceDescrizione)
                End If
                If .BackgroundStyle.Border <> DevComponents.DotNetBar.eStyleBorderType.None Then
                    .BackgroundStyle.BorderColor = System.Drawing.Color.Black
                    .BackgroundStyle.BorderWidth = 1
                End If
                'Modifica per gestire l'andata a capo di un testo senza spazi 
                'nel caso in cui la lunghezza del testo sia molto maggiore della larghezza della form 
                'e la label impostata senza AutoSize=False
                If .AutoSize Then
                    ' An auto-sized plain Label is added to the form only to measure text width
                    ' and height. It is removed again before the branch ends.
                    Dim tstLbl As New System.Windows.Forms.Label
                    tstLbl.Width = 0
                    tstLbl.Height = 0
                    tstLbl.Font = objControl.Font
                    tstLbl.AutoSize = True
                    tstLbl.Text = .Text.Trim
                    '
                    ActiveForm.Controls.Add(tstLbl)
                    ' The wrap limit is half the form width for a multi-line label and three
                    ' quarters for a single-line one. On a form 800 wide, that is 400 or 600
                    ' pixels.
                    Dim maxWidth As Integer = CInt(ActiveForm.Width * 0.5)
                    If Not .IsMultiLine Then
                        maxWidth = CInt(ActiveForm.Width * 0.75)
                    End If
                    If .AutoSize AndAlso tstLbl.Width > maxWidth Then
                        '29/10/2011 - Nuova routine che senza capire perchè ha iniziato a non funzionare sotto VB 2010
                        tstLbl.Text = String.Empty 'devo azzerare la proprietà Text della label temporanea per partire da capo
                        tstLbl.Width = maxWidth
                        tstLbl.Height = 0
                        '
                        Dim testoOriginale As String = .Text.Trim
                        .Text = String.Empty
                        '
                        Dim i As Integer = 0
                        ' The first line takes characters until the measured width reaches the
                        ' limit, then runs on to the next space so no word is split. The loop
                        ' below then puts each remaining word on its own line, and every line
                        ' break adds 10 to maxH.
                        While i < testoOriginale.Length AndAlso tstLbl.Width < maxWidth
                            tstLbl.Text &= testoOriginale(i)
                            i += 1
                        End While
                        While i < testoOriginale.Length AndAlso testoOriginale(i) <> " "c
                            tstLbl.Text &= testoOriginale(i)
                            i += 1
                        End While
                        .Text &= tstLbl.Text
                        If i < testoOriginale.Length Then
                            .Text &= Environment.NewLine
                            maxH += 10
                            i += 1 'aggiunto dopo aver inserito il carattere "CRLF"
                        End If
                        tstLbl.Text = String.Empty
                        '
                        While i < testoOriginale.Length
                            While i < testoOriginale.Length AndAlso testoOriginale(i) <> " "c
                                tstLbl.Text &= testoOriginale(i)
                                i += 1
                            End While
                            .Text &= tstLbl.Text
                            If i < testoOriginale.Length Then
                                .Text &= Environment.NewLine
                                maxH += 10
                                i += 1 'aggiunto dopo aver inserito il carattere "CRLF"
                            End If
                            tstLbl.Text = String.Empty
                        End While
                        ' The measuring label receives the full wrapped text, so its auto size
                        ' gives the label's final width and height.
                        tstLbl.Text = .Text
                    End If
                    '
                    If .AutoSize Then
                        .Width = tstLbl.Width
                        .Height = tstLbl.Height
                    End If
                    ActiveForm.Controls.Remove(tstLbl)
                End If
                maxH += 5 'Pixel aggiuntivi per la spaziatura sopra l'oggetto label
                ' maxH becomes the top padding: 5 for an unwrapped label and 25 for one broken
                ' into three lines.
                .BackgroundStyle.PaddingTop = maxH
                ' Right-aligned text keeps 5 pixels clear of the right edge.
                If .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Far Then
                    .BackgroundStyle.PaddingRight = 5
                End If
            End With

        ElseIf TypeOf objControl Is MyLinkLabel Then
            With DirectCast(objControl, MyLinkLabel)
                If .AutoSize Then
                    .Width = 0
                    .Height = 0
                End If
                ' Link labels always take the connection message from the language table, so
                ' Constants.Messages.Connessione must be present.
                .MsgConnessione = DescrizioniInLingua.Item(Constants.Messages.Connessione)
                '
                If .AutoSize AndAlso .Width > 150 * ActiveScreen.Width_FattoreMoltiplicativo Then
                    ' Text wider than 150 pixels times the screen width factor is wrapped with the
                    ' same scheme as labels. Here a ReflectionLabel does the measuring, and the
                    ' top padding does not grow.
                    Dim tstLbl As New DevComponents.DotNetBar.Controls.ReflectionLabel
                    Dim i As Integer = 0
                    tstLbl.Font = .Font
                    tstLbl.BackgroundStyle.TextAlignment = .TextAlign
                    tstLbl.Text = String.Empty
                    tstLbl.Width = 0
                    Dim testoOriginale As String = .Text.Trim
                    .Text = String.Empty
                    ActiveForm.Controls.Add(tstLbl)
                    '
                    While i < testoOriginale.Length AndAlso tstLbl.Width < 150 * ActiveScreen.Width_FattoreMoltiplicativo
                        tstLbl.Text &= testoOriginale(i)
                        i += 1
                    End While
                    While i < testoOriginale.Length AndAlso testoOriginale(i) <> " "c
                        tstLbl.Text &= testoOriginale(i)
                        i += 1
                    End While
                    .Text &= tstLbl.Text
                    If i < testoOriginale.Length Then
                        .Text &= Environment.NewLine
                        i += 1 'aggiunto dopo aver inserito il carattere "CRLF"
                    End If
                    tstLbl.Text = String.Empty
                    '
                    While i < testoOriginale.Length
                        While i < testoOriginale.Length AndAlso testoOriginale(i) <> " "c
                            tstLbl.Text &= testoOriginale(i)
                            i += 1
                        End While
                        .Text &= tstLbl.Text
                        If i < testoOriginale.Length Then
                            .Text &= Environment.NewLine
                            i += 1 'aggiunto dopo aver inserito il carattere "CRLF"
                        End If
                        tstLbl.Text = String.Empty
                    End While
                    '
                    ActiveForm.Controls.Remove(tstLbl)
                End If
            End With

        ElseIf TypeOf objControl Is MyTextBox Then
            With DirectCast(objControl, MyTextBox)
                .Font = New Font(.OriginalFont.Name, CSng(.OriginalFont.Size * FormResized), .OriginalFont.Style, .OriginalFont.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        ' ToString turns a DBNull cell into empty text. A DataField that RigaDB
                        ' doesn't hold makes the lookup throw.
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
                If .Multiline Then
                    .ScrollBars = ScrollBars.Vertical
                End If
            End With

        ElseIf TypeOf objControl Is MyTextEditor Then
            With DirectCast(objControl, MyTextEditor)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyNumericBox Then
            With DirectCast(objControl, MyNumericBox)
                ' Numeric, date, check, radio, button and grid controls take the shared standard
                ' fonts from MyObjDefinition rather than their own OriginalFont.
                .Font = New Font(MyObjDefinition.FontStd.TextBox.Name, CSng(MyObjDefinition.FontStd.TextBox.Size * FormResized), MyObjDefinition.FontStd.TextBox.Style, MyObjDefinition.FontStd.TextBox.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyComboBox Then
            With DirectCast(objControl, MyComboBox)
                .Font = New Font(.OriginalFont.Name, CSng(.OriginalFont.Size * FormResized), .OriginalFont.Style, .OriginalFont.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyComboBoxPartialSearch Then
            With DirectCast(objControl, MyComboBoxPartialSearch)
                .Font = New Font(.OriginalFont.Name, CSng(.OriginalFont.Size * FormResized), .OriginalFont.Style, .OriginalFont.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyTreeViewCheck Then
            With DirectCast(objControl, MyTreeViewCheck)
                ' A non-zero designer width is kept. Only a zero width is computed, as 8 pixels
                ' per character of the longest node text times the width factor: at factor 1, a
                ' 20-character text gives 160.
                Dim TempWidth As Integer = 0
                If .Width > 0 Then
                    TempWidth = .Width
                End If
                For Each Riga As MyTreeViewNodeCheck In .Nodes
                    If Riga.IndiceDescrizione > 0 Then
                        Riga.Text = DescrizioniInLingua.Item(Riga.IndiceDescrizione)
                    End If
                    '
                    If .Width = 0 AndAlso Riga.Text.Length * 8 * ActiveScreen.Width_FattoreMoltiplicativo > TempWidth Then
                        TempWidth = CInt(Riga.Text.Length * 8 * ActiveScreen.Width_FattoreMoltiplicativo)
                    End If
                Next
                '
                .Width = TempWidth
                '
                If .Width < 110 * ActiveScreen.Width_FattoreMoltiplicativo Then
                    ' The width is then kept between 110 and 750 times the factor, so a list whose
                    ' longest text is 10 characters widens from 80 to 110.
                    .Width = CInt(110 * ActiveScreen.Width_FattoreMoltiplicativo)
                ElseIf .Width > 750 * ActiveScreen.Width_FattoreMoltiplicativo Then
                    .Width = CInt(750 * ActiveScreen.Width_FattoreMoltiplicativo)
                End If
                '
                Dim conta As Integer = 0
                If .Nodes.Count > 0 Then
                    ' Se non imposta MaxVisibleNodes, l'oggetto mantiene l'altezza della ruota dei colori
                    ' Quindi, se non definito il default normale è 4.25, mentre se è impostato MaxVisibleNodes è 8.5
                    If .MaxVisibleNodes = 0 OrElse .Nodes.Count <= .MaxVisibleNodes Then
                        conta = .Nodes.Count
                    Else
                        conta = .MaxVisibleNodes
                        .Scrollable = True
                    End If
                End If
                '
                Select Case conta
                    ' Height per visible node depends on the count and the image height. Under 8
                    ' nodes it is 21 pixels with 16-pixel images, else 25; under 15 it is 24 or
                    ' 28; from 15 on it is 20 per node plus 4. Five nodes with 16-pixel images at
                    ' factor 1 give 105. Under 15, even with no nodes, ImageList must hold an
                    ' image.
                    Case Is < 8
                        Select Case .ImageList.Images(0).Height
                            Case 16
                                .Height = CInt(conta * 21 * ActiveScreen.Height_FattoreMoltiplicativo)
                            Case Else
                                .Height = CInt(conta * 25 * ActiveScreen.Height_FattoreMoltiplicativo)
                        End Select
                    Case Is < 15
                        Select Case .ImageList.Images(0).Height
                            Case 16
                                .Height = CInt(conta * 24 * ActiveScreen.Height_FattoreMoltiplicativo)
                            Case Else
                                .Height = CInt(conta * 28 * ActiveScreen.Height_FattoreMoltiplicativo)
                        End Select
                    Case Else
                        .Height = CInt(4 * ActiveScreen.Height_FattoreMoltiplicativo + conta * 20 * ActiveScreen.Height_FattoreMoltiplicativo)
                End Select
            End With

        ElseIf TypeOf objControl Is MyDateBox Then
            With DirectCast(objControl, MyDateBox)
                .Font = New Font(MyObjDefinition.FontStd.TextBox.Name, CSng(MyObjDefinition.FontStd.TextBox.Size * FormResized), MyObjDefinition.FontStd.TextBox.Style, MyObjDefinition.FontStd.TextBox.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        ' CDate works on the cell's text, so an empty or non-date value throws
                        ' instead of clearing the box.
                        .Value = CDate(RigaDB.Item(.DataField).ToString)
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyCheckBox Then
            With DirectCast(objControl, MyCheckBox)
                .Font = New Font(MyObjDefinition.FontStd.RadioButton.Name, CSng(MyObjDefinition.FontStd.CheckBox.Size * FormResized), MyObjDefinition.FontStd.CheckBox.Style, MyObjDefinition.FontStd.CheckBox.Unit)
                If RigaDB IsNot Nothing Then
                    If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                        .Text = RigaDB.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyDataGrid Then
            Dim maxW, intColonneVisibili As Integer
            With DirectCast(objControl, MyDataGrid)
                ' The grid stays hidden while its columns, splits and width are reworked, and it
                ' is shown again at the end of the branch.
                .Visible = False
                .Font = New Font(MyObjDefinition.FontStd.GridRow.Name, CSng(MyObjDefinition.FontStd.GridRow.Size * FormResized), MyObjDefinition.FontStd.GridRow.Style, MyObjDefinition.FontStd.GridRow.Unit)
                .MsgElimina = DescrizioniInLingua.Item(Constants.Messages.EliminaRigaGrid)
                ' MaxRow sets a height for that many rows plus one, with 7% slack. MaxRow 5 and
                ' RowHeight 20 give CInt(6 * 20 * 1.07) = 128.
                If .MaxRow > 0 Then .Height = CInt((.MaxRow + 1) * .RowHeight * 1.07)

                Dim intMaxLunghCaption, intMaxRigheCaption As Integer
                For Each objColumn As MyDataGridTextColumn In .Columns
                    intMaxLunghCaption = 0
                    intMaxRigheCaption = 0
                    With objColumn
                        ' Vertical headings write the caption one character per line, capped at 12
                        ' characters, and keep the line count for the caption height below. A
                        ' caption of Qty becomes Q, t and y on three lines.
                        If .IndiceDescrizione > 0 AndAlso .Caption.Length = 0 Then
                            If DirectCast(objControl, MyDataGrid).VerticalHeading Then
                                .Caption = String.Empty
                                Dim strCaption As String = DescrizioniInLingua.Item(.IndiceDescrizione).TrimEnd
                                If strCaption.Length > 12 Then
                                    intMaxRigheCaption = 12
                                    strCaption = strCaption.Substring(0, 12)
                                ElseIf strCaption.Length > intMaxRigheCaption Then
                                    intMaxRigheCaption = strCaption.Length
                                End If
                                For i As Integer = 0 To strCaption.Length - 2
                                    .Caption &= strCaption.Substring(i, 1) & Environment.NewLine
                                Next
                                .Caption &= strCaption.Substring(strCaption.Length - 1)
                            Else
                                .Caption = DescrizioniInLingua.Item(.IndiceDescrizione)
                            End If
                        End If
                        ' A visible column with no width gets 8 pixels per character of the larger
                        ' of MaxLength and caption length, kept between 80 and 400 times the
                        ' factor. MaxLength 30 at factor 1 gives 240, and that value is saved as
                        ' OriginalWidth.
                        If .Width = 0 AndAlso .Visibile Then
                            If .MaxLength > .Caption.Length Then
                                .Width = CInt(.MaxLength * 8 * ActiveScreen.Width_FattoreMoltiplicativo)
                            Else
                                .Width = CInt(.Caption.Length * 8 * ActiveScreen.Width_FattoreMoltiplicativo)
                            End If
                            If .Width > 400 * ActiveScreen.Width_FattoreMoltiplicativo Then
                                .Width = CInt(400 * ActiveScreen.Width_FattoreMoltiplicativo)
                            ElseIf .Width < 80 * ActiveScreen.Width_FattoreMoltiplicativo Then
                                .Width = CInt(80 * ActiveScreen.Width_FattoreMoltiplicativo)
                            End If
                            .OriginalWidth = .Width
                        End If
                        ' A positive resize percentage always scales from OriginalWidth, not from
                        ' the current width, so 240 at 20% becomes 192 no matter how often this
                        ' runs.
                        If FormResizedPerc > 0 AndAlso .OriginalWidth > 0 Then
                            .Width = CInt(.OriginalWidth * ((100 - FormResizedPerc) / 100))
                        End If

                        'Standard
                        With DirectCast(objControl, MyDataGrid).Splits(.Split).DisplayColumns(objColumn)
                            .HeadingStyle.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
                            If DirectCast(objControl, MyDataGrid).VerticalHeading Then
                                .HeadingStyle.VerticalAlignment = C1.Win.C1TrueDBGrid.AlignVertEnum.Top
                            End If
                            If objColumn.ButtonStyle Then 'Personalizzazione "non standard"
                                .ButtonText = True
                            End If
                            If objColumn.Allineamento = MyDataGridTextColumn.valAllineamento.Centro Then
                                .Style.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Center
                            ElseIf objColumn.Allineamento = MyDataGridTextColumn.valAllineamento.Destra Then
                                .Style.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Far
                            Else
                                .Style.HorizontalAlignment = C1.Win.C1TrueDBGrid.AlignHorzEnum.Near
                            End If
                            .Width = objColumn.Width

                            ' Only visible columns count toward the grid width and the
                            ' visible-column count. Hidden columns also lose user resizing.
                            If objColumn.Visibile Then
                                .Visible = True
                                maxW += .Width
                                intColonneVisibili += 1
                            Else
                                .AllowSizing = False
                            End If
                            ' Locked columns cannot be resized. Unless they are check-box columns,
                            ' they show blue text on the default control background.
                            If objColumn.Locked Then
                                .Locked = True
                                .AllowSizing = False
                                If Not TypeOf objColumn Is MyDataGridCheckBoxColumn Then
                                    .Style.ForeColor = Color.Blue
                                    .Style.BackColor = Control.DefaultBackColor
                                End If
                            End If
                        End With
                        '
                        If intMaxRigheCaption > 0 Then
                            ' Caption height is one standard unit per heading line beyond the
                            ' first, so a three-line vertical heading gets twice the standard
                            ' height.
                            DirectCast(objControl, MyDataGrid).Splits(.Split).ColumnCaptionHeight = MyObjDefinition.HeightStd.GridCaption * (intMaxRigheCaption - 1)
                            DirectCast(objControl, MyDataGrid).Splits(.Split).CaptionHeight = MyObjDefinition.HeightStd.GridCaption * (intMaxRigheCaption - 1)
                        Else
                            DirectCast(objControl, MyDataGrid).Splits(.Split).ColumnCaptionHeight = MyObjDefinition.HeightStd.GridCaption
                            DirectCast(objControl, MyDataGrid).Splits(.Split).CaptionHeight = MyObjDefinition.HeightStd.GridCaption
                        End If
                    End With
                Next

                'calcolo della larghezza degli spaliters
                If .Splits.Count > 1 Then
                    ' With several splits, each split's size becomes the sum of its visible column
                    ' widths.
                    For Each objSpliter As C1.Win.C1TrueDBGrid.Split In .Splits
                        objSpliter.SplitSize = 0
                        For Each objColumn As C1.Win.C1TrueDBGrid.C1DisplayColumn In objSpliter.DisplayColumns
                            If objColumn.Visible Then
                                objSpliter.SplitSize += objColumn.Width
                            End If
                        Next
                    Next
                End If
                'Se c'è necessità di scroll
                If .AllowAddNew OrElse .VScrollBar.Style <> C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.None Then
                    ' Room for the vertical scroll bar is 5 units with fewer than three visible
                    ' columns and 18 otherwise. Then 2 pixels are added per visible column and 10
                    ' units for record selectors. Three visible columns of 100 at factor 1, with a
                    ' scroll bar and selectors, give 300 + 18 + 6 + 10 = 334.
                    If intColonneVisibili < 3 Then
                        maxW += CInt(5 * ActiveScreen.Width_FattoreMoltiplicativo)
                    Else
                        maxW += CInt(18 * ActiveScreen.Width_FattoreMoltiplicativo)
                    End If
                End If
                maxW += intColonneVisibili * 2
                '
                If .RecordSelectors Then
                    maxW += CInt(10 * ActiveScreen.Width_FattoreMoltiplicativo)
                End If
                'Aggiunta righe per mantenere la larghezza della data grid quando ha pochi campi
                'Ad esempio: Scroll Catalogo - Precedenti proprietari)
                If .AllowAddNew OrElse .VScrollBar.Style <> C1.Win.C1TrueDBGrid.ScrollBarStyleEnum.None Then
                    ' With scrolling, a grid under 200 units gets 15 more and one over 950 is
                    ' capped at 950. Grids without scrolling or add-new keep the width computed
                    ' above.
                    If maxW < CInt(200 * ActiveScreen.Width_FattoreMoltiplicativo) Then
                        maxW += CInt(15 * ActiveScreen.Width_FattoreMoltiplicativo)
                    ElseIf maxW > CInt(950 * ActiveScreen.Width_FattoreMoltiplicativo) Then
                        maxW = CInt(950 * ActiveScreen.Width_FattoreMoltiplicativo)
                    End If
                End If
                .Width = maxW
                .Visible = True
            End With

        ElseIf TypeOf objControl Is MyDataGrid_New Then
            With DirectCast(objControl, MyDataGrid_New)
                .Visible = False
                .Font = New Font(MyObjDefinition.FontStd.GridRow.Name, CSng(MyObjDefinition.FontStd.GridRow.Size * FormResized), MyObjDefinition.FontStd.GridRow.Style, MyObjDefinition.FontStd.GridRow.Unit)
                .MsgElimina = DescrizioniInLingua.Item(Constants.Messages.EliminaRigaGrid)
                ' Uses the same MaxRow height formula as the older grid, with the row height read
                ' from the table element.
                If .MaxRow > 0 Then .Height = CInt((.MaxRow + 1) * .TableElement.RowHeight * 1.07)
                '
                .Visible = True
            End With

        ElseIf TypeOf objControl Is MyRadioButton Then
            With DirectCast(objControl, MyRadioButton)
                .Font = New Font(MyObjDefinition.FontStd.RadioButton.Name, CSng(MyObjDefinition.FontStd.RadioButton.Size * FormResized), MyObjDefinition.FontStd.RadioButton.Style, MyObjDefinition.FontStd.RadioButton.Unit)
                ' Radio buttons always take the localized text when an index is set, even over
                ' designer text.
                If .IndiceDescrizione > 0 Then .Text = DescrizioniInLingua.Item(.IndiceDescrizione)
            End With

        ElseIf TypeOf objControl Is MyButton Then
            Dim maxWidth As Integer
            With DirectCast(objControl, MyButton)
                .Font = New Font(MyObjDefinition.FontStd.Button.Name, CSng(MyObjDefinition.FontStd.Button.Size * FormResized), MyObjDefinition.FontStd.Button.Style, MyObjDefinition.FontStd.Button.Unit)
                ' Buttons are sized to 8% of the form width unless they are already wider and
                ' localized, in which case they keep their own width.
                maxWidth = CInt(ActiveForm.Width * 0.08)
                If .Width > maxWidth AndAlso .IndiceDescrizione > 0 Then
                    maxWidth = .Width
                End If
                If .IndiceDescrizione > 0 Then
                    .Text = DescrizioniInLingua.Item(.IndiceDescrizione)
                End If
                If Not .AutoSize OrElse maxWidth <> CInt(ActiveForm.Width * 0.08) Then 'Label e DateBox Width = Panel Width * 0.08
                    .Width = maxWidth
                    ' The height is saved before AutoSize is turned off and restored right after,
                    ' so the fixed-width button keeps its current height.
                    Dim tmpHeight As Integer = .Height
                    .AutoSize = False
                    .Height = tmpHeight
                ElseIf .AutoSize AndAlso .Height = MyObjDefinition.HeightStd.Button Then
                    ' An auto-sized button at standard height grows by half a standard height for
                    ' every full 12 characters. A standard height of 24 with a 30-character text
                    ' gives 24 + 12 * 2 = 48.
                    .Height = CInt(MyObjDefinition.HeightStd.Button + (MyObjDefinition.HeightStd.Button * 0.5 * Math.Floor(.Text.Length / 12)))
                End If
            End With

        ElseIf TypeOf objControl Is MyMenu Then
            With DirectCast(objControl, MyMenu)
                ' Submenus, their drop-down items and plain items take localized text, switch to
                ' auto size, and then get 5 units of extra width.
                For i = 0 To .Items.Count - 1
                    If TypeOf .Items(i) Is MyMenuSubMenu Then
                        With DirectCast(.Items(i), MyMenuSubMenu)
                            If .IndiceDescrizione > 0 Then
                                .Text = DescrizioniInLingua.Item(.IndiceDescrizione)
                            End If
                            .AutoSize = True
                            .Width += CInt(5 * ActiveScreen.Width_FattoreMoltiplicativo)
                            '
                            For Each vcMenuItem As MyMenuItem In .DropDownItems
                                If vcMenuItem.IndiceDescrizione > 0 Then
                                    vcMenuItem.Text = DescrizioniInLingua.Item(vcMenuItem.IndiceDescrizione)
                                End If
                                vcMenuItem.AutoSize = True
                                vcMenuItem.Width += CInt(5 * ActiveScreen.Width_FattoreMoltiplicativo)
                            Next
                        End With
                    ElseIf TypeOf .Items(i) Is MyMenuItem Then
                        With DirectCast(.Items(i), MyMenuItem)
                            If .IndiceDescrizione > 0 Then
                                .Text = DescrizioniInLingua.Item(.IndiceDescrizione)
                            End If
                            .AutoSize = True
                            .Width += CInt(5 * ActiveScreen.Width_FattoreMoltiplicativo)
                        End With
                    End If
                Next
            End With

        ElseIf TypeOf objControl Is MyToolBar Then
            With DirectCast(objControl, MyToolBar)
                ' Toolbar buttons are localized only in their tooltips; their text is left
                ' unchanged.
                For Each vbTBB As MyToolBarButton In .Buttons
                    If vbTBB.IndiceDescrizione > 0 Then
                        vbTBB.ToolTipText = DescrizioniInLingua.Item(vbTBB.IndiceDescrizione)
                    End If
                Next
            End With

        ElseIf TypeOf objControl Is MyMonthCalendar Then

        ElseIf TypeOf objControl Is MyPanel Then
            ' Containers never join the column pass, so this left offset is their final horizontal
            ' position. It is taken from the monitor height: 11 pixels on a 1080 monitor.
            DirectCast(objControl, MyPanel).Left = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)

        ElseIf TypeOf objControl Is MyTabControl Then
            DirectCast(objControl, MyTabControl).Left = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)

        ElseIf TypeOf objControl Is MyTabControlPage Then
            DirectCast(objControl, MyTabControlPage).Left = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)

        ElseIf TypeOf objControl Is MyPanelScrollable Then
            DirectCast(objControl, MyPanelScrollable).Left = CInt(ActiveScreen.ActiveMonitor.Bounds.Height * 0.01)
        End If
    End Sub

    ''' <summary>
    ''' Resets data controls to empty values. It visits the form's own controls and, inside
    ''' top-level panels, scrollable panels and tab controls, two more levels of nested containers;
    ''' data controls nested deeper are not reached. Only top-level scrollable panels are unwrapped
    ''' to their inner container.
    ''' </summary>
    Sub AzzeraForm(ActiveForm As Control)
        For Each objControl As Control In ActiveForm.Controls
            If TypeOf objControl Is MyNumericBox OrElse TypeOf objControl Is MyTextBox OrElse TypeOf objControl Is MyTextEditor OrElse _
                    TypeOf objControl Is MyComboBox OrElse TypeOf objControl Is MyDateBox OrElse TypeOf objControl Is MyCheckBox OrElse _
                    TypeOf objControl Is MyTreeViewCheck Then
                AzzeraFormObj(objControl)

            ElseIf TypeOf objControl Is MyPanel OrElse TypeOf objControl Is MyPanelScrollable OrElse TypeOf objControl Is MyTabControl Then 'se il controllo è un panel o tabcontrol

                Dim ctrlTemp As Control = objControl
                If TypeOf ctrlTemp Is MyPanelScrollable Then
                    ctrlTemp = DirectCast(DirectCast(ctrlTemp, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
                End If
                '
                For Each objChild As Control In ctrlTemp.Controls
                    If TypeOf objChild Is MyPanel OrElse TypeOf objChild Is MyPanelScrollable OrElse TypeOf objChild Is MyTabControl OrElse TypeOf objChild Is MyTabControlPage OrElse TypeOf objChild Is DevComponents.DotNetBar.SuperTabControlPanel Then

                        For Each objChild2 As Control In objChild.Controls
                            If TypeOf objChild2 Is MyPanel OrElse TypeOf objChild2 Is MyPanelScrollable OrElse TypeOf objChild2 Is MyTabControl OrElse TypeOf objChild2 Is MyTabControlPage OrElse TypeOf objChild2 Is DevComponents.DotNetBar.SuperTabControlPanel Then

                                For Each objChild3 As Control In objChild2.Controls
                                    If TypeOf objChild3 Is MyNumericBox OrElse TypeOf objChild3 Is MyTextBox OrElse TypeOf objChild3 Is MyTextEditor OrElse _
                                            TypeOf objChild3 Is MyComboBox OrElse TypeOf objChild3 Is MyDateBox OrElse TypeOf objChild3 Is MyCheckBox OrElse _
                                            TypeOf objChild3 Is MyTreeViewCheck Then
                                        AzzeraFormObj(objChild3)
                                    End If
                                Next

                            ElseIf TypeOf objChild2 Is MyNumericBox OrElse TypeOf objChild2 Is MyTextBox OrElse TypeOf objChild2 Is MyTextEditor OrElse _
                                   TypeOf objChild2 Is MyComboBox OrElse TypeOf objChild2 Is MyDateBox OrElse TypeOf objChild2 Is MyCheckBox OrElse TypeOf objChild2 Is MyTreeViewCheck Then
                                AzzeraFormObj(objChild2)
                            End If
                        Next

                    ElseIf TypeOf objChild Is MyNumericBox OrElse TypeOf objChild Is MyTextBox OrElse TypeOf objChild Is MyTextEditor OrElse TypeOf objChild Is MyComboBox OrElse _
                           TypeOf objChild Is MyDateBox OrElse TypeOf objChild Is MyCheckBox OrElse TypeOf objChild Is MyTreeViewCheck Then
                        AzzeraFormObj(objChild)
                    End If
                Next
            End If
        Next
    End Sub

    ''' <summary>
    ''' Text controls are cleared by setting Text to Nothing. A date box resets to the current date
    ''' and time rather than to empty, and tree nodes are switched off through their image keys.
    ''' </summary>
    Private Sub AzzeraFormObj(objControl As Object)
        If TypeOf objControl Is MyNumericBox Then
            DirectCast(objControl, MyNumericBox).Text = Nothing

        ElseIf TypeOf objControl Is MyTextBox Then
            DirectCast(objControl, MyTextBox).Text = Nothing

        ElseIf TypeOf objControl Is MyTextEditor Then
            DirectCast(objControl, MyTextEditor).Text = Nothing

        ElseIf TypeOf objControl Is MyComboBox Then
            With DirectCast(objControl, MyComboBox)
                ' Under one application name every combo's text is cleared. Otherwise only combos
                ' without a DisplayMember lose their text, and bound lists are left as they are.
                If Constants.Application.NomeSoftware.ToLower = "obnodex4cell" Then
                    .Text = Nothing
                    'il testo perde il selezione poiche il metodo .text di telerik combo agisce prima su ListelementText che su selindex provocando il reset del selindex(lista singoli valori combo)
                    If .DisplayMember IsNot Nothing AndAlso .DisplayMember.Length > 0 Then
                        .SelectedIndex = -1
                    End If
                ElseIf .DisplayMember Is Nothing OrElse .DisplayMember.Length = 0 Then
                    .Text = Nothing
                End If
                ' A non-empty DefaultValue is selected afterwards, so the default wins over the
                ' clearing above.
                If .DefaultValue.Length > 0 Then
                    .SelectedValue = .DefaultValue
                End If
            End With

        ElseIf TypeOf objControl Is MyDateBox Then
            ' A date box has no empty state here, so clearing it shows the current moment.
            DirectCast(objControl, MyDateBox).Value = Now

        ElseIf TypeOf objControl Is MyCheckBox Then
            DirectCast(objControl, MyCheckBox).Checked = False

        ElseIf TypeOf objControl Is MyTreeViewCheck Then
            With DirectCast(objControl, MyTreeViewCheck)
                For Each objNode As MyTreeViewNodeCheck In .Nodes
                    ' The OFF and ON image keys hold each node's check state; RiempiFormObj and
                    ' SalvataggioDatiObj read and write the same keys.
                    objNode.ImageKey = "OFF"
                    objNode.SelectedImageKey = "OFF"
                Next
            End With
        End If
    End Sub

    ''' <summary>
    ''' Copies dataRowAttivo into matching data controls, down to three levels of nested panels, tab
    ''' controls and pages below a top-level container. Below the top level, a MyPanelScrollable is
    ''' not treated as a container, so its children aren't filled. Date boxes and tree nodes keep
    ''' their state when the row has no value, so AzzeraForm usually runs first.
    ''' </summary>
    Sub RiempiForm(ActiveForm As Control, dataRowAttivo As Object)
        For Each objControl As Control In ActiveForm.Controls
            If TypeOf objControl Is MyNumericBox OrElse TypeOf objControl Is MyTextBox OrElse TypeOf objControl Is MyTextEditor OrElse _
                    TypeOf objControl Is MyComboBox OrElse TypeOf objControl Is MyDateBox OrElse TypeOf objControl Is MyCheckBox OrElse _
                    TypeOf objControl Is MyTreeViewCheck Then
                RiempiFormObj(objControl, dataRowAttivo)

            ElseIf TypeOf objControl Is MyPanel OrElse TypeOf objControl Is MyPanelScrollable OrElse TypeOf objControl Is MyTabControlPage OrElse TypeOf objControl Is MyTabControl Then 'se il controllo è un panel o tabcontrol

                Dim ctrlTemp As Control = objControl
                If TypeOf ctrlTemp Is MyPanelScrollable Then
                    ctrlTemp = DirectCast(DirectCast(ctrlTemp, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
                End If
                '
                For Each objChild As Control In ctrlTemp.Controls
                    If TypeOf objChild Is MyPanel OrElse TypeOf objChild Is MyTabControl OrElse TypeOf objChild Is MyTabControlPage OrElse TypeOf objChild Is DevComponents.DotNetBar.SuperTabControlPanel Then

                        For Each objChild2 As Control In objChild.Controls
                            If TypeOf objChild2 Is MyPanel OrElse TypeOf objChild2 Is MyTabControl OrElse TypeOf objChild2 Is MyTabControlPage OrElse TypeOf objChild2 Is DevComponents.DotNetBar.SuperTabControlPanel Then

                                For Each objChild3 As Control In objChild2.Controls
                                    If TypeOf objChild3 Is MyPanel OrElse TypeOf objChild3 Is MyTabControl OrElse TypeOf objChild3 Is MyTabControlPage OrElse TypeOf objChild3 Is DevComponents.DotNetBar.SuperTabControlPanel Then

                                        For Each objChild4 As Control In objChild3.Controls
                                            If TypeOf objChild4 Is MyNumericBox OrElse TypeOf objChild4 Is MyTextBox OrElse TypeOf objChild4 Is MyTextEditor OrElse _
                                                    TypeOf objChild4 Is MyComboBox OrElse TypeOf objChild4 Is MyDateBox OrElse TypeOf objChild4 Is MyCheckBox OrElse _
                                                    TypeOf objChild4 Is MyTreeViewCheck Then
                                                RiempiFormObj(objChild4, dataRowAttivo)
                                            End If
                                        Next

                                    ElseIf TypeOf objChild3 Is MyNumericBox OrElse TypeOf objChild3 Is MyTextBox OrElse TypeOf objChild3 Is MyTextEditor OrElse _
                                            TypeOf objChild3 Is MyComboBox OrElse TypeOf objChild3 Is MyDateBox OrElse TypeOf objChild3 Is MyCheckBox OrElse _
                                            TypeOf objChild3 Is MyTreeViewCheck Then
                                        RiempiFormObj(objChild3, dataRowAttivo)
                                    End If
                                Next
                            ElseIf TypeOf objChild2 Is MyNumericBox OrElse TypeOf objChild2 Is MyTextBox OrElse TypeOf objChild2 Is MyTextEditor OrElse _
                                   TypeOf objChild2 Is MyComboBox OrElse TypeOf objChild2 Is MyDateBox OrElse TypeOf objChild2 Is MyCheckBox OrElse TypeOf objChild2 Is MyTreeViewCheck Then
                                RiempiFormObj(objChild2, dataRowAttivo)
                            End If
                        Next

                    ElseIf TypeOf objChild Is MyNumericBox OrElse TypeOf objChild Is MyTextBox OrElse TypeOf objChild Is MyTextEditor OrElse _
                           TypeOf objChild Is MyComboBox OrElse TypeOf objChild Is MyDateBox OrElse TypeOf objChild Is MyCheckBox OrElse TypeOf objChild Is MyTreeViewCheck Then
                        RiempiFormObj(objChild, dataRowAttivo)
                    End If
                Next
            End If
        Next
    End Sub
    ''' <summary>
    ''' drAttivo is late-bound and must expose Table and Item, as a DataRow does. Fields missing
    ''' from its table are skipped, so the control keeps its value.
    ''' </summary>
    Private Sub RiempiFormObj(objControl As Control, drAttivo As Object)
        If TypeOf objControl Is MyNumericBox Then
            With DirectCast(objControl, MyNumericBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    If drAttivo.Item(.DataField).ToString IsNot DBNull.Value Then
                        .Text = drAttivo.Item(.DataField).ToString
                    End If

                End If
            End With

        ElseIf TypeOf objControl Is MyTextBox Then
            With DirectCast(objControl, MyTextBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    If drAttivo.Item(.DataField).ToString IsNot DBNull.Value Then
                        .Text = drAttivo.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyTextEditor Then
            With DirectCast(objControl, MyTextEditor)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    If drAttivo.Item(.DataField).ToString IsNot DBNull.Value Then
                        .Text = drAttivo.Item(.DataField).ToString
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyComboBox Then
            With DirectCast(objControl, MyComboBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    If drAttivo.Item(.DataField).ToString IsNot DBNull.Value Then
                        ' Under one application name, a drop-down list selects by value and also
                        ' shows the text, and DBNull clears the selection.
                        If .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList AndAlso Constants.Application.NomeSoftware.ToLower = "obnodex4cell" Then

                            If drAttivo.Item(.DataField) Is DBNull.Value Then
                                .SelectedIndex = -1
                            Else
                                .SelectedValue = drAttivo.Item(.DataField)
                                .Text = drAttivo.Item(.DataField).ToString
                            End If
                        Else
                            ' A bound combo whose cell holds an Integer selects that value and
                            ' returns at once, skipping the text assignment below.
                            If .DataSource IsNot Nothing Then
                                If drAttivo.Item(.DataField).GetType Is GetType(Integer) Then
                                    .SelectedValue = Integer.Parse(CStr(drAttivo.Item(.DataField)))
                                    Exit Sub
                                End If
                            End If
                            '
                            If drAttivo.Item(.DataField) IsNot DBNull.Value Then
                                .Text = drAttivo.Item(.DataField).ToString
                            End If
                        End If
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyDateBox Then
            With DirectCast(objControl, MyDateBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    ' The date is applied only when the cell is not DBNull, not the default date
                    ' and later than the cutoff in the code; otherwise the box keeps its value.
                    ' DirectCast requires the cell to hold a Date.
                    If drAttivo.Item(.DataField) IsNot DBNull.Value AndAlso drAttivo.Item(.DataField) <> CDate(Nothing) AndAlso DirectCast(drAttivo.Item(.DataField), Date) > New Date(1900, 1, 1) Then
                        .Value = DirectCast(drAttivo.Item(.DataField), Date)
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyCheckBox Then
            With DirectCast(objControl, MyCheckBox)
                ' A missing field and a DBNull cell both leave the box unchecked.
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) AndAlso drAttivo.Item(.DataField) IsNot DBNull.Value Then
                    .Checked = CBool(drAttivo.Item(.DataField))
                Else
                    .Checked = False
                End If
            End With

        ElseIf TypeOf objControl Is MyTreeViewCheck Then
            With DirectCast(objControl, MyTreeViewCheck)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 AndAlso drAttivo.Table.Columns.Contains(.DataField) Then
                    If drAttivo.Item(.DataField) IsNot DBNull.Value Then
                        If drAttivo.Item(.DataField).ToString.Trim.Length > 0 Then
                            ' The cell holds comma-separated node tags in the format
                            ' SalvataggioDatiObj writes, so "3,7," splits into 3, 7 and an empty
                            ' last item. Nodes whose Tag matches are switched ON, while the others
                            ' are not switched OFF here.
                            Dim chkFields As String() = drAttivo.Item(.DataField).ToString.Split(CChar(","))
                            For Each chkDesc In chkFields
                                For Each objNode As MyTreeViewNodeCheck In .Nodes
                                    If objNode.Tag.ToString = chkDesc Then
                                        objNode.ImageKey = "ON"
                                        objNode.SelectedImageKey = "ON"
                                    End If
                                Next
                            Next
                        End If
                    End If
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Builds an empty DataTable with one column per data-bound control, typed to match what that
    ''' control saves. Only the top level and one container level below it are scanned. Columns.Add
    ''' throws when two controls share a DataField, so DataField names must be unique within these
    ''' levels.
    ''' </summary>
    Function CreateTable(ActiveForm As Control) As DataTable
        Dim dtNewTable As New DataTable

        For Each objControl As Control In ActiveForm.Controls
            If TypeOf objControl Is MyNumericBox OrElse TypeOf objControl Is MyTextBox OrElse TypeOf objControl Is MyTextEditor OrElse _
                    TypeOf objControl Is MyComboBox OrElse TypeOf objControl Is MyDateBox OrElse TypeOf objControl Is MyCheckBox OrElse _
                    TypeOf objControl Is MyTreeViewCheck Then
                CreateTableObj(objControl, dtNewTable)

            ElseIf TypeOf objControl Is MyPanel OrElse TypeOf objControl Is MyPanelScrollable OrElse TypeOf objControl Is MyTabControlPage OrElse TypeOf objControl Is MyTabControl Then 'se il controllo è un panel o tabcontrol

                Dim ctrlTemp As Control = objControl
                If TypeOf ctrlTemp Is MyPanelScrollable Then
                    ctrlTemp = DirectCast(DirectCast(ctrlTemp, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
                End If
                '
                For Each objChild As Control In ctrlTemp.Controls
                    If TypeOf objChild Is MyNumericBox OrElse TypeOf objChild Is MyTextBox OrElse TypeOf objChild Is MyTextEditor OrElse _
                           TypeOf objChild Is MyComboBox OrElse TypeOf objChild Is MyDateBox OrElse TypeOf objChild Is MyCheckBox OrElse TypeOf objChild Is MyTreeViewCheck Then
                        CreateTableObj(objChild, dtNewTable)
                    End If
                Next
            End If
        Next

        Return dtNewTable
    End Function
    Private Sub CreateTableObj(objControl As Control, dtNew As DataTable)
        If TypeOf objControl Is MyNumericBox Then
            With DirectCast(objControl, MyNumericBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' Boxes without decimal places give Integer columns; boxes with decimal places
                    ' give Double.
                    If .DecimalPlaces = 0 Then
                        dtNew.Columns.Add(.DataField, GetType(Integer))
                    Else
                        dtNew.Columns.Add(.DataField, GetType(Double))
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyDateBox Then
            With DirectCast(objControl, MyDateBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    dtNew.Columns.Add(.DataField, GetType(DateTime))
                End If
            End With

        ElseIf TypeOf objControl Is MyTextBox Then
            With DirectCast(objControl, MyTextBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    dtNew.Columns.Add(.DataField, GetType(String))
                End If
            End With

        ElseIf TypeOf objControl Is MyTextEditor Then
            With DirectCast(objControl, MyTextEditor)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    dtNew.Columns.Add(.DataField, GetType(String))
                End If
            End With

        ElseIf TypeOf objControl Is MyComboBox Then
            With DirectCast(objControl, MyComboBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' Drop-down lists get Integer columns except under one application name, where
                    ' text is stored instead. This test compares the name with its exact casing.
                    If .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList AndAlso Constants.Application.NomeSoftware <> "obnodex4cell" Then
                        dtNew.Columns.Add(.DataField, GetType(Integer))
                    Else
                        dtNew.Columns.Add(.DataField, GetType(String))
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyCheckBox Then
            With DirectCast(objControl, MyCheckBox)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    dtNew.Columns.Add(.DataField, GetType(Boolean))
                End If
            End With

        ElseIf TypeOf objControl Is MyTreeViewCheck Then
            With DirectCast(objControl, MyTreeViewCheck)
                If .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    dtNew.Columns.Add(.DataField, GetType(String))
                End If
            End With

        End If
    End Sub

    ''' <summary>
    ''' Validates each data control and writes it into RigaDB in control order, down to the same
    ''' nesting levels as AzzeraForm. The first control that fails its required check stops the walk
    ''' and returns False. Controls visited before it have already written their values into RigaDB.
    ''' </summary>
    Function SalvataggioDati(ActiveForm As Control, Optional RigaDB As Object = Nothing) As Boolean
        For Each objControl As Control In ActiveForm.Controls
            If TypeOf objControl Is MyNumericBox OrElse TypeOf objControl Is MyTextBox OrElse TypeOf objControl Is MyTextEditor OrElse _
                    TypeOf objControl Is MyComboBox OrElse TypeOf objControl Is MyDateBox OrElse TypeOf objControl Is MyCheckBox OrElse _
                    TypeOf objControl Is MyTreeViewCheck Then
                If Not SalvataggioDatiObj(objControl, RigaDB) Then
                    Return False
                End If

            ElseIf TypeOf objControl Is MyPanel OrElse TypeOf objControl Is MyPanelScrollable OrElse TypeOf objControl Is MyTabControlPage OrElse TypeOf objControl Is MyTabControl Then 'se il controllo è un panel o tabcontrol
                Dim ctrlTemp As Control = objControl
                If TypeOf ctrlTemp Is MyPanelScrollable Then
                    ctrlTemp = DirectCast(DirectCast(ctrlTemp, MyPanelScrollable).Controls.Item(0), Telerik.WinControls.UI.RadScrollablePanelContainer)
                End If
                '
                For Each objChild As Control In ctrlTemp.Controls
                    If TypeOf objChild Is MyPanel OrElse TypeOf objChild Is MyTabControl OrElse TypeOf objChild Is MyTabControlPage OrElse TypeOf objChild Is DevComponents.DotNetBar.SuperTabControlPanel Then
                        For Each objChild2 As Control In objChild.Controls
                            If TypeOf objChild2 Is MyPanel OrElse TypeOf objChild2 Is MyTabControl OrElse TypeOf objChild2 Is MyTabControlPage OrElse TypeOf objChild2 Is DevComponents.DotNetBar.SuperTabControlPanel Then
                                For Each objChild3 As Control In objChild2.Controls
                                    If TypeOf objChild3 Is MyNumericBox OrElse TypeOf objChild3 Is MyTextBox OrElse TypeOf objChild3 Is MyTextEditor OrElse _
                                             TypeOf objChild3 Is MyComboBox OrElse TypeOf objChild3 Is MyDateBox OrElse TypeOf objChild3 Is MyCheckBox OrElse _
                                             TypeOf objChild3 Is MyTreeViewCheck Then
                                        If Not SalvataggioDatiObj(objChild3, RigaDB) Then
                                            Return False
                                        End If
                                    End If
                                Next
                            ElseIf TypeOf objChild2 Is MyNumericBox OrElse TypeOf objChild2 Is MyTextBox OrElse TypeOf objChild2 Is MyTextEditor OrElse _
                                   TypeOf objChild2 Is MyComboBox OrElse TypeOf objChild2 Is MyDateBox OrElse TypeOf objChild2 Is MyCheckBox OrElse TypeOf objChild2 Is MyTreeViewCheck Then
                                If Not SalvataggioDatiObj(objChild2, RigaDB) Then
                                    Return False
                                End If
                                '
                            End If
                        Next
                    ElseIf TypeOf objChild Is MyNumericBox OrElse TypeOf objChild Is MyTextBox OrElse TypeOf objChild Is MyTextEditor OrElse _
                           TypeOf objChild Is MyComboBox OrElse TypeOf objChild Is MyDateBox OrElse TypeOf objChild Is MyCheckBox OrElse TypeOf objChild Is MyTreeViewCheck Then
                        If Not SalvataggioDatiObj(objChild, RigaDB) Then
                            Return False
                        End If
                        '
                    End If
                Next
            End If
        Next
        Return True
    End Function
    ''' <summary>
    ''' Returns False only when a required control, one with IndiceMsg above zero, is empty. It then
    ''' shows the localized message at that index, focuses the control and writes nothing. With
    ''' RigaDB Nothing it only validates.
    ''' </summary>
    Public Function SalvataggioDatiObj(objControl As Object, Optional RigaDB As Object = Nothing) As Boolean
        If TypeOf objControl Is MyNumericBox Then
            With DirectCast(objControl, MyNumericBox)
                If .IndiceMsg > 0 AndAlso .Text.Trim.Length = 0 Then
                    MessageBox.Show(DescrizioniInLingua.Item(.IndiceMsg), DescrizioniInLingua.Item(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Focus()
                    Return False
                End If
                '
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' An empty numeric box stores its Minimum rather than DBNull, so a cleared
                    ' field saves as the lowest allowed value.
                    If .Text.Trim.Length > 0 Then
                        RigaDB.Item(.DataField) = .Text
                    Else
                        RigaDB.Item(.DataField) = .Minimum
                    End If
                End If
            End With
            '
        ElseIf TypeOf objControl Is MyTextBox Then
            With DirectCast(objControl, MyTextBox)
                If .IndiceMsg > 0 AndAlso .Text.Trim.Length = 0 Then
                    MessageBox.Show(DescrizioniInLingua.Item(.IndiceMsg), DescrizioniInLingua.Item(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Focus()
                    Return False
                End If
                '
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    RigaDB.Item(.DataField) = .Text
                End If
            End With

            '
        ElseIf TypeOf objControl Is MyTextEditor Then
            With DirectCast(objControl, MyTextEditor)
                If .IndiceMsg > 0 AndAlso .Text.Trim.Length = 0 Then
                    MessageBox.Show(DescrizioniInLingua.Item(.IndiceMsg), DescrizioniInLingua.Item(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Focus()
                    Return False
                End If
                '
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    RigaDB.Item(.DataField) = .Text
                End If
            End With

        ElseIf TypeOf objControl Is MyComboBox Then
            With DirectCast(objControl, MyComboBox)
                If .IndiceMsg > 0 AndAlso .Text.Trim.Length = 0 Then
                    MessageBox.Show(DescrizioniInLingua.Item(.IndiceMsg), DescrizioniInLingua.Item(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Focus()
                    Return False
                End If
                '
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' Drop-down lists store the selected value. Under one application name, a list
                    ' with no selection stores DBNull, except the sfondo field, which stores the
                    ' typed text. Other lists with a DisplayMember store DBNull in that case, and
                    ' all remaining combos store their text.
                    If .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList AndAlso Constants.Application.NomeSoftware.ToLower = "obnodex4cell" Then
                        If .SelectedValue IsNot Nothing Then
                            RigaDB.Item(.DataField) = .SelectedValue
                        Else
                            Select Case .DataField.ToLower
                                Case "sfondo"
                                    RigaDB.Item(.DataField) = .Text
                                Case Else
                                    RigaDB.Item(.DataField) = DBNull.Value
                            End Select
                        End If

                    ElseIf .DropDownStyle = Telerik.WinControls.RadDropDownStyle.DropDownList AndAlso .DisplayMember IsNot Nothing AndAlso .DisplayMember.Length > 0 Then
                        'Modifica realizzata per memorizzare il valore e non il testo in caso di ComboBox con ValueMember e DisplayMember
                        If .SelectedValue IsNot Nothing Then
                            RigaDB.Item(.DataField) = .SelectedValue
                        Else
                            RigaDB.Item(.DataField) = DBNull.Value
                        End If

                    Else
                        RigaDB.Item(.DataField) = .Text
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyDateBox Then
            With DirectCast(objControl, MyDateBox)
                If .IndiceMsg > 0 AndAlso .Text.Trim.Length = 0 Then
                    MessageBox.Show(DescrizioniInLingua.Item(.IndiceMsg), DescrizioniInLingua.Item(Constants.Messages.Attenzione), MessageBoxButtons.OK, MessageBoxIcon.Warning)
                    .Focus()
                    Return False
                End If
                '
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' The box's no-data text saves as DBNull. A short-format box saves the date at
                    ' midnight, so a time part shown elsewhere is not kept.
                    If .Text = .NoDataValue Then
                        RigaDB.Item(.DataField) = DBNull.Value
                    Else
                        If .Format = DateTimePickerFormat.Short Then
                            RigaDB.Item(.DataField) = .Value.Date
                        Else
                            RigaDB.Item(.DataField) = .Value
                        End If
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyCheckBox Then
            With DirectCast(objControl, MyCheckBox)
                ' Check boxes have no required check and always store True or False.
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    If .Checked Then
                        RigaDB.Item(.DataField) = True
                    Else
                        RigaDB.Item(.DataField) = False
                    End If
                End If
            End With

        ElseIf TypeOf objControl Is MyTreeViewCheck Then
            With DirectCast(objControl, MyTreeViewCheck)
                If RigaDB IsNot Nothing AndAlso .DataField IsNot Nothing AndAlso .DataField.Length > 0 Then
                    ' The tags of nodes switched ON are joined, each followed by a comma: nodes
                    ' tagged 3 and 7 give "3,7,", and no nodes give an empty string. RiempiFormObj
                    ' reads this format back.
                    RigaDB.Item(.DataField) = String.Empty
                    For Each objNode As MyTreeViewNodeCheck In .Nodes
                        If objNode.ImageKey = "ON" Then
                            RigaDB.Item(.DataField) = RigaDB.Item(.DataField).ToString & objNode.Tag.ToString & ","
                        End If
                    Next
                End If
            End With
        End If
        '
        Return True
    End Function

End Class
