Imports FunzioniComuni
Imports System.IO

''' <summary>
''' Classe che gestisce i salvataggi ed i ripristini degli archivi dati e memorizza le date di ultima modifica e di ultimo salvataggio.
''' </summary>
Public Class Backup

#Region "Dichiarazioni"

    Private _ConfigurazioniSoftware As ConfigurazioniSoftware
    Private ReadOnly FunzioniFiles As New GestioneFiles

    Public dsCopie As New DataSet
    Public dtCopie As New DataTable

    Public dtUltimaSegnalazione As New DataTable

#End Region

#Region "Proprieta"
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
        Set(ByVal Value As ConfigurazioniSoftware)
            _ConfigurazioniSoftware = Value
        End Set
    End Property

#End Region

#Region "ClassModuleData"

    Private ReadOnly Property NomeFileArchivio As String
        Get
            ' The name is joined straight onto PercorsoFilesCopie, so that path must already end
            ' with a separator. OpenDb, HasSegnalazione, SaveLastModify and GenerateXmlFile all
            ' use this file, and RipristinaArchivi builds the same path by hand.
            Return ConfigurazioniSoftware.PercorsoFilesCopie & "Copie.xml"
        End Get
    End Property

#End Region

#Region "ClassModuleMethod"
    ''' <summary>
    ''' When the file is missing, this builds the two tables, keys dtCopie on Archivio and writes
    ''' them with their schema. It then seeds one row per catalog. When the file exists, it reloads
    ''' the file, and the inline schema restores the key that Rows.Find needs.
    ''' </summary>
    Public Sub OpenDb()

        'serve per creare o leggere un file di salvataggio delle copie
        If Not FunzioniFiles.File.TestaEsistenza(NomeFileArchivio) Then

            With dtCopie

                .Columns.Add("Archivio", GetType(String))
                .Columns.Add("UltimaModifica", GetType(DateTime))
                .Columns.Add("UltimoSalvataggio", GetType(DateTime))

                Dim dcCopie(0) As DataColumn

                dcCopie(0) = dtCopie.Columns("Archivio")
                dtCopie.PrimaryKey = dcCopie

            End With

            With dtUltimaSegnalazione

                .TableName = "PARAMETRI"
                .Columns.Add("UltimaSegnalazione", GetType(DateTime))

                ' PARAMETRI always gets exactly one row, and HasSegnalazione reads it as row 0.
                .Rows.Add(New Object() {Now})

            End With


            dsCopie.Tables.Add(dtCopie)
            dsCopie.Tables.Add(dtUltimaSegnalazione)
            dsCopie.WriteXml(ConfigurazioniSoftware.PercorsoFilesCopie & "Copie.xml", XmlWriteMode.WriteSchema)

            GenerateXmlFile()

        Else
            ' Each tracking call reopens the file through OpenDb, so the tables from the previous
            ' read are dropped before ReadXml loads the current content.
            dsCopie.Tables.Clear()

            dsCopie.ReadXml(NomeFileArchivio)

            dtCopie = dsCopie.Tables(0)

            ' A file with no archive rows is reseeded from the catalogs and rewritten.
            If dtCopie.Rows.Count = 0 Then GenerateXmlFile()

        End If

    End Sub
    ''' <summary>
    ''' Genera un file xml configurato con gli archivi dei cataloghi
    ''' </summary>
    ''' <remarks></remarks>
    Private Sub GenerateXmlFile()

        Dim myCataloghi As New Cataloghi With {.ConfigurazioniSoftware = ConfigurazioniSoftware}
        Dim myListCataloghi As List(Of CatalogoClass) = myCataloghi.Load

        For Each Catalogo As CatalogoClass In myListCataloghi

            With dtCopie

                Dim drNew As DataRow = .NewRow()

                drNew("Archivio") = Catalogo.Codice
                ' New rows have no UltimoSalvataggio, so HasSegnalazione treats them as never
                ' saved. A repeated Codice breaks the Archivio key, and Rows.Add throws.
                .Rows.Add(drNew)
                drNew("UltimaModifica") = Now

            End With

        Next
        dsCopie.WriteXml(NomeFileArchivio, XmlWriteMode.WriteSchema)

    End Sub

    ''' <summary>
    ''' Verifica se esiste almeno una segnalazione su un archivio
    ''' </summary>
    ''' <returns>True se esiste almeno una segnalazione</returns>
    ''' <remarks></remarks>
    Public Function HasSegnalazione() As Boolean

        HasSegnalazione = False

        OpenDb()

        If dtCopie.Rows.Count > 0 Then

            Dim dtUlt As DataTable = dsCopie.Tables("PARAMETRI")

            Dim X As DataRow

            ' A scan runs only once ProponiSalvataggiOgni calendar days have passed since the last
            ' warning. For example, a warning on the 1st with the option set to 7 gives 9 days on
            ' the 10th, and 9 >= 7 starts the scan.
            If DateDiff(DateInterval.Day, CDate(dtUlt.Rows(0).Item("UltimaSegnalazione")), Now) >= ConfigurazioniSoftware.CurrentOptions.ProponiSalvataggiOgni Then

                For Each X In dtCopie.Rows

                    If X("UltimoSalvataggio") Is DBNull.Value Then

                        'non è mai stato fatto un salvataggio
                        If DateDiff(DateInterval.Day, CDate(dtUlt.Rows(0).Item("UltimaSegnalazione")), CDate(X("UltimaModifica"))) = 0 Then Continue For

                        HasSegnalazione = True

                    Else

                        'è stato fatta una modifica dopo l'ultimo salvataggio
                        If DateDiff(DateInterval.Day, CDate(X("UltimaModifica")), CDate(X("UltimoSalvataggio"))) >= 0 Then Continue For

                        HasSegnalazione = True

                    End If

                    If HasSegnalazione Then Exit For

                Next

                ' The warning date is reset whenever the interval has elapsed, even if no row was
                ' flagged, so the next scan waits a full interval again.
                dtUlt.Rows(0).Item("UltimaSegnalazione") = Now

                dsCopie.WriteXml(NomeFileArchivio, XmlWriteMode.WriteSchema)
            End If

            dtUlt.Dispose()

        End If

    End Function

    Public Sub SaveLastModify(ByVal CodiceArchivio As String, Optional ByVal IsBackup As Boolean = False)

        OpenDb()

        ' A code with no row gets a new row with both its Archivio key and a modification date.
        Dim drSeek As DataRow = dtCopie.Rows.Find(CodiceArchivio)

        If drSeek Is Nothing Then

            drSeek = dtCopie.NewRow

            drSeek("Archivio") = CodiceArchivio
            ' A new row starts with a modification date, as GenerateXmlFile gives, which
            ' HasSegnalazione reads beside the save date.
            drSeek("UltimaModifica") = Now

            dtCopie.Rows.Add(drSeek)

        End If

        ' IsBackup decides which date is stamped. SalvataggioArchivi passes True, so the save date
        ' is stamped; other callers leave the default and stamp the modification date.
        If Not IsBackup Then

            drSeek("UltimaModifica") = Now

        Else

            drSeek("UltimoSalvataggio") = Now

        End If

        dsCopie.WriteXml(NomeFileArchivio, XmlWriteMode.WriteSchema)

        dtCopie.Dispose()
        dsCopie.Dispose()

    End Sub
    ''' <summary>
    ''' Salva fisicamente i files e le tabelle di un direttorio dati specifico
    ''' </summary>
    ''' <param name="NomeArchivio"></param>
    ''' <remarks></remarks>
    Public Sub SalvataggioArchivi(ByVal NomeArchivio As String, Optional ByVal SalvataggioPath As String = "")

        ' Nothing is copied or stamped unless the live data folder exists.
        If FunzioniFiles.Directory.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio) Then

            If SalvataggioPath.Length = 0 Then SalvataggioPath = ConfigurazioniSoftware.PercorsoFilesCopie

            ' Any previous backup of this archive is removed and the folder recreated, so only the
            ' latest copy is kept.
            FunzioniFiles.Directory.Delete(SalvataggioPath & NomeArchivio)

            FunzioniFiles.Directory.Create(SalvataggioPath & NomeArchivio)

            ' If no file matches the given name, the lookup tries again with underscores turned
            ' into spaces. The copy is always stored under the given name, so "A_B" finds "A
            ' B.xml" and saves it as "A_B.xml". If neither file exists, nothing is copied and
            ' RipristinaArchivi later fails on that missing file.
            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & ".xml") Then
                IO.File.Copy(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & ".xml", SalvataggioPath & NomeArchivio & "\" & NomeArchivio & ".xml")
            ElseIf FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio.Replace("_", " ") & ".xml") Then
                IO.File.Copy(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio.Replace("_", " ") & ".xml", SalvataggioPath & NomeArchivio & "\" & NomeArchivio & ".xml")
            End If

            If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & " DefinizioneCampi.xml") Then
                IO.File.Copy(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & " DefinizioneCampi.xml", SalvataggioPath & NomeArchivio & "\" & NomeArchivio & " DefinizioneCampi.xml")
            ElseIf FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio.Replace("_", " ") & " DefinizioneCampi.xml") Then
                IO.File.Copy(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio.Replace("_", " ") & " DefinizioneCampi.xml", SalvataggioPath & NomeArchivio & "\" & NomeArchivio & " DefinizioneCampi.xml")
            End If

            My.Computer.FileSystem.CopyDirectory(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio, SalvataggioPath & NomeArchivio & "\Dati")

            ' The code is stamped in upper case, which is the key RipristinaArchivi looks up.
            SaveLastModify(NomeArchivio.ToUpper, True)

        End If

    End Sub


    ''' <summary>
    ''' Ripristina fisicamente un archivio dati compresso precedentemente creato.
    ''' </summary>
    ''' <param name="NomeArchivio"></param>
    ''' <remarks></remarks>
    Public Sub RipristinaArchivi(ByVal NomeArchivio As String, Optional ByVal SalvataggioPath As String = "")

        If SalvataggioPath.Length = 0 Then SalvataggioPath = ConfigurazioniSoftware.PercorsoFilesCopie

        ' A backup without its data folder throws here, one without its files at their copy (both
        ' with the framework's wording), before the live data folder is deleted.
        If Not FunzioniFiles.Directory.TestaEsistenza(SalvataggioPath & NomeArchivio & "\Dati") Then Throw New DirectoryNotFoundException("Could not find a part of the path '" & SalvataggioPath & NomeArchivio & "\Dati'.")

        ' Both definition files are overwritten first. The live data folder is only deleted once
        ' they are in place.
        IO.File.Copy(SalvataggioPath & NomeArchivio & "\" & NomeArchivio & ".xml", ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & ".xml", True)

        IO.File.Copy(SalvataggioPath & NomeArchivio & "\" & NomeArchivio & " DefinizioneCampi.xml", ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio & " DefinizioneCampi.xml", True)

        ' The live folder is deleted and replaced by the backup's Dati folder.
        FunzioniFiles.Directory.Delete(ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio)

        My.Computer.FileSystem.CopyDirectory(SalvataggioPath & NomeArchivio & "\Dati", ConfigurazioniSoftware.PercorsoFilesDB & NomeArchivio)

        ' The tracking file is read separately from dsCopie, always from PercorsoFilesCopie, even
        ' when SalvataggioPath points elsewhere.
        Dim dsRipristino As New DataSet
        Dim dtUltimaModifica As DataTable
        dsRipristino.ReadXml(ConfigurazioniSoftware.PercorsoFilesCopie & "Copie.xml")

        dtUltimaModifica = dsRipristino.Tables(0)
        ' Find returns Nothing when the upper-cased code has no row, and the member access then
        ' throws after the files have already been restored.
        With dtUltimaModifica.Rows.Find(NomeArchivio.ToUpper)

            ' Setting the modification date to the save date makes the check in HasSegnalazione
            ' give 0, so the restored archive no longer raises a warning.
            .Item("UltimaModifica") = .Item("UltimoSalvataggio")

        End With

        dsRipristino.WriteXml(ConfigurazioniSoftware.PercorsoFilesCopie & "Copie.xml", XmlWriteMode.WriteSchema)
        dtUltimaModifica.Dispose()
        dsRipristino.Dispose()

    End Sub


#End Region

End Class
