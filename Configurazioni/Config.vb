' Stores the user's personal and billing details and two licensing records (License and Trial) as
' XML files, each holding a single row. Each class pairs a Read with a Write. Read builds an empty
' DataTable with the expected columns, lets ConfigurazioniSoftware.FastOpenXml fill it from the
' file and copies row 0 into properties. Write rebuilds the same columns, stores the properties as
' one row and saves it with WriteXml, schema included. User.Read must run first, because it copies
' the file paths from ConfigurazioniSoftware into its License and Trial objects, whose own Read
' and Write use them.
Imports System.Data
Imports System.Windows.Forms
Imports FunzioniComuni
Imports SpreadsheetGear

''' <summary>
''' Holds the user's details as strings. ConfigurazioniSoftware must be assigned before Read or
''' Write, since both dereference it for file paths.
''' </summary>
Public Class User
    Property ConfigurazioniSoftware As ConfigurazioniSoftware

    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' Loads the user file if it exists. There is no Try here, so a read or parse error reaches the
    ''' caller, unlike License.Read and Trial.Read, which report it in a MessageBox.
    ''' </summary>
    Sub Read()
        ' These paths are set before the existence test, so License and Trial get their file names
        ' even when the user file is missing.
        Trial.FileName = ConfigurazioniSoftware.FileTrial
        License.FileName = ConfigurazioniSoftware.FileLicenza

        If FunzioniFiles.File.TestaEsistenza(ConfigurazioniSoftware.FileUtente) = True Then
            ' The column names must match those written by Write, because the filled table is read
            ' back by name below.
            Dim TBAppoggio As New System.Data.DataTable
            With TBAppoggio.Columns
                .Add("Mail", GetType(System.String))
                .Add("Cognome", GetType(System.String))
                .Add("Nome", GetType(System.String))
                .Add("CodiceFiscale", GetType(System.String))
                .Add("RagioneSociale", GetType(System.String))
                .Add("PartitaIva", GetType(System.String))
                .Add("CodiceFiscaleAzienda", GetType(System.String))
                .Add("CodiceDestinatario", GetType(System.String))
                .Add("Indirizzo", GetType(System.String))
                .Add("CAP", GetType(System.String))
                .Add("Citta", GetType(System.String))
                .Add("Provincia", GetType(System.String))
                .Add("Nazione", GetType(System.String))
                .Add("Richieste", GetType(System.String))
            End With

            ' FastOpenXml takes a list of tables; here the list carries only this one.
            Dim TBDataSet As New List(Of System.Data.DataTable)
            TBDataSet.Add(TBAppoggio)

            ConfigurazioniSoftware.FastOpenXml(TBDataSet, ConfigurazioniSoftware.FileUtente)

            ' Only the first row is read. An empty table makes Rows(0) throw, and any extra rows
            ' are ignored.
            With TBAppoggio.Rows(0)
                ' A DBNull cell becomes an empty string, so after Read no property holds Nothing;
                ' every column below follows the same pattern.
                If .Item("Mail") IsNot DBNull.Value Then
                    Mail = .Item("Mail").ToString
                Else
                    Mail = String.Empty
                End If

                If .Item("Cognome") IsNot DBNull.Value Then
                    Cognome = .Item("Cognome").ToString
                Else
                    Cognome = String.Empty
                End If

                If .Item("Nome") IsNot DBNull.Value Then
                    Nome = .Item("Nome").ToString
                Else
                    Nome = String.Empty
                End If

                If .Item("CodiceFiscale") IsNot DBNull.Value Then
                    CodiceFiscale = .Item("CodiceFiscale").ToString
                Else
                    CodiceFiscale = String.Empty
                End If

                If .Item("RagioneSociale") IsNot DBNull.Value Then
                    RagioneSociale = .Item("RagioneSociale").ToString
                Else
                    RagioneSociale = String.Empty
                End If

                If .Item("PartitaIva") IsNot DBNull.Value Then
                    PartitaIva = .Item("PartitaIva").ToString
                Else
                    PartitaIva = String.Empty
                End If

                If .Item("CodiceFiscaleAzienda") IsNot DBNull.Value Then
                    CodiceFiscaleAzienda = .Item("CodiceFiscaleAzienda").ToString
                Else
                    CodiceFiscaleAzienda = String.Empty
                End If

                If .Item("CodiceDestinatario") IsNot DBNull.Value Then
                    CodiceDestinatario = .Item("CodiceDestinatario").ToString
                Else
                    CodiceDestinatario = String.Empty
                End If

                If .Item("Indirizzo") IsNot DBNull.Value Then
                    Indirizzo = .Item("Indirizzo").ToString
                Else
                    Indirizzo = String.Empty
                End If

                If .Item("CAP") IsNot DBNull.Value Then
                    CAP = .Item("CAP").ToString
                Else
                    CAP = String.Empty
                End If

                If .Item("Citta") IsNot DBNull.Value Then
                    Citta = .Item("Citta").ToString
                Else
                    Citta = String.Empty
                End If

                If .Item("Provincia") IsNot DBNull.Value Then
                    Provincia = .Item("Provincia").ToString
                Else
                    Provincia = String.Empty
                End If

                If .Item("Nazione") IsNot DBNull.Value Then
                    Nazione = .Item("Nazione").ToString
                Else
                    Nazione = String.Empty
                End If

                If .Item("Richieste") IsNot DBNull.Value Then
                    Richieste = .Item("Richieste").ToString
                Else
                    Richieste = String.Empty
                End If
            End With

            TBAppoggio.Dispose()

            ' HasData becomes True only after an existing file has been loaded without error.
            HasData = True
        Else
            ' A missing file is not an error: the properties keep whatever values they had, which
            ' are empty strings by default.
            HasData = False
        End If
    End Sub

    ''' <summary>
    ''' Saves the current properties as a one-row table and overwrites FileUtente. Read does not
    ''' have to run first, and empty strings are written as they are.
    ''' </summary>
    Sub Write()
        Dim MioDataset As New DataSet()
        Dim TabellaGenerale As New System.Data.DataTable

        With TabellaGenerale.Columns
            .Add("Mail", GetType(System.String))
            .Add("Cognome", GetType(System.String))
            .Add("Nome", GetType(System.String))
            .Add("CodiceFiscale", GetType(System.String))
            .Add("RagioneSociale", GetType(System.String))
            .Add("PartitaIva", GetType(System.String))
            .Add("CodiceFiscaleAzienda", GetType(System.String))
            .Add("CodiceDestinatario", GetType(System.String))
            .Add("Indirizzo", GetType(System.String))
            .Add("CAP", GetType(System.String))
            .Add("Citta", GetType(System.String))
            .Add("Provincia", GetType(System.String))
            .Add("Nazione", GetType(System.String))
            .Add("Richieste", GetType(System.String))
        End With

        ' Rows.Add() with no arguments creates and appends an empty row, which the With block then
        ' fills column by column.
        With TabellaGenerale.Rows.Add()
            .Item("Mail") = Mail
            .Item("Cognome") = Cognome
            .Item("Nome") = Nome
            .Item("CodiceFiscale") = CodiceFiscale
            .Item("RagioneSociale") = RagioneSociale
            .Item("PartitaIva") = PartitaIva
            .Item("CodiceFiscaleAzienda") = CodiceFiscaleAzienda
            .Item("CodiceDestinatario") = CodiceDestinatario
            .Item("Indirizzo") = Indirizzo
            .Item("CAP") = CAP
            .Item("Citta") = Citta
            .Item("Provincia") = Provincia
            .Item("Nazione") = Nazione
            .Item("Richieste") = Richieste
        End With

        MioDataset.Tables.Add(TabellaGenerale)

        ' WriteSchema embeds the column definitions in the file, so the column types are stored
        ' alongside the data.
        MioDataset.WriteXml(ConfigurazioniSoftware.FileUtente, XmlWriteMode.WriteSchema)

        TabellaGenerale.Dispose()
        MioDataset.Dispose()

        HasData = True
    End Sub

    ''' <summary>
    ''' True after Read has loaded an existing file or after any Write; False after Read finds no
    ''' file.
    ''' </summary>
    Property HasData As Boolean

    ''' <summary>
    ''' Both objects are created together with the User, but their FileName is set only inside
    ''' User.Read.
    ''' </summary>
    ReadOnly Property License As New LicenseClass
    ReadOnly Property Trial As New TrialClass

    Public Property Mail As String = String.Empty
    Public Property Cognome As String = String.Empty
    Public Property Nome As String = String.Empty
    Public Property CodiceFiscale As String = String.Empty
    Public Property RagioneSociale As String = String.Empty
    Public Property PartitaIva As String = String.Empty
    Public Property CodiceFiscaleAzienda As String = String.Empty
    Public Property CodiceDestinatario As String = String.Empty
    Public Property Indirizzo As String = String.Empty
    Public Property CAP As String = String.Empty
    Public Property Citta As String = String.Empty
    Public Property Provincia As String = String.Empty
    Public Property Nazione As String = String.Empty
    Public Property Richieste As String = String.Empty
End Class

''' <summary>
''' Holds a registration key and two date strings, stored under the columns Cxa, Dxa and D4A.
''' </summary>
Public Class LicenseClass
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' FileName must already be set, which User.Read does; the argument only supplies FastOpenXml.
    ''' Any exception is shown in a MessageBox and then swallowed, so on failure HasData keeps its
    ''' previous value and some properties may already have been overwritten.
    ''' </summary>
    Sub Read(ConfigurazioniSoftware As ConfigurazioniSoftware)
        Try
            If FunzioniFiles.File.TestaEsistenza(FileName) = True Then
                Dim TBAppoggio As New System.Data.DataTable
                With TBAppoggio.Columns
                    .Add("Cxa", GetType(System.String))
                    .Add("Dxa", GetType(System.String))
                    .Add("D4A", GetType(System.String))
                End With

                Dim TBDataSet As New List(Of System.Data.DataTable)
                TBDataSet.Add(TBAppoggio)

                ConfigurazioniSoftware.FastOpenXml(TBDataSet, FileName)

                With TBAppoggio.Rows(0)
                    ' Columns.Contains is checked first because Item with an unknown column name
                    ' throws. AndAlso skips the Item call when the column is absent, so the
                    ' property becomes an empty string.
                    If TBAppoggio.Columns.Contains("Cxa") = True AndAlso .Item("Cxa") IsNot DBNull.Value Then
                        RegistrationKey = .Item("Cxa").ToString
                    Else
                        RegistrationKey = String.Empty
                    End If

                    If TBAppoggio.Columns.Contains("Dxa") = True AndAlso .Item("Dxa") IsNot DBNull.Value Then
                        DataUltimoTest = .Item("Dxa").ToString
                    Else
                        DataUltimoTest = String.Empty
                    End If

                    If TBAppoggio.Columns.Contains("D4A") = True AndAlso .Item("D4A") IsNot DBNull.Value Then
                        DataUltimoTestAssistenza = .Item("D4A").ToString
                    Else
                        DataUltimoTestAssistenza = String.Empty
                    End If
                End With

                TBAppoggio.Dispose()

                HasData = True
            Else
                HasData = False
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    ''' <summary>
    ''' Follows the same steps as User.Write, but writes to FileName and then calls ChangeFileDates
    ''' on the result.
    ''' </summary>
    Sub Write()
        Dim MioDataset As New DataSet()
        Dim TabellaGenerale As New System.Data.DataTable

        With TabellaGenerale.Columns
            .Add("Cxa", GetType(System.String))
            .Add("Dxa", GetType(System.String))
            .Add("D4A", GetType(System.String))
        End With

        With TabellaGenerale.Rows.Add()
            .Item("Cxa") = RegistrationKey
            .Item("Dxa") = DataUltimoTest
            .Item("D4A") = DataUltimoTestAssistenza
        End With

        MioDataset.Tables.Add(TabellaGenerale)

        ' The file is overwritten as a whole; it holds exactly one row with the three current
        ' values.
        MioDataset.WriteXml(FileName, XmlWriteMode.WriteSchema)

        TabellaGenerale.Dispose()
        MioDataset.Dispose()

        ' Runs only after the DataSet has written the file and been disposed, so it acts on the
        ' completed file.
        FunzioniFiles.File.ChangeFileDates(FileName)

        ' Set only when no exception occurred, since a failure in WriteXml propagates before this
        ' line.
        HasData = True
    End Sub

    Property RegistrationKey As String = String.Empty
    Property HasData As Boolean = False
    Property DataUltimoTest As String = String.Empty
    Property DataUltimoTestAssistenza As String = String.Empty
    Property FileName As String = String.Empty
End Class

''' <summary>
''' Holds an installation date, a last-access date, an integer counter and an activation-request
''' date under the columns Dx1a to Dx4a.
''' </summary>
Public Class TrialClass
    Private ReadOnly FunzioniFiles As New FunzioniComuni.GestioneFiles

    ''' <summary>
    ''' Same contract as License.Read: FileName must be set beforehand, and any error is shown in a
    ''' MessageBox rather than thrown.
    ''' </summary>
    Sub Read(ConfigurazioniSoftware As ConfigurazioniSoftware)
        Try
            If FunzioniFiles.File.TestaEsistenza(FileName) = True Then
                Dim TBAppoggio As New System.Data.DataTable
                With TBAppoggio.Columns
                    ' Dx3a is declared as String for reading even though Write stores it as Int32;
                    ' the value is converted below.
                    .Add("Dx1a", GetType(System.String))
                    .Add("Dx2a", GetType(System.String))
                    .Add("Dx3a", GetType(System.String))
                    .Add("Dx4a", GetType(System.String))
                End With

                Dim TBDataSet As New List(Of System.Data.DataTable)
                TBDataSet.Add(TBAppoggio)

                ConfigurazioniSoftware.FastOpenXml(TBDataSet, FileName)

                With TBAppoggio.Rows(0)
                    If TBAppoggio.Columns.Contains("Dx1a") = True AndAlso .Item("Dx1a") IsNot DBNull.Value Then
                        DataInstallazione = .Item("Dx1a").ToString
                    Else
                        DataInstallazione = String.Empty
                    End If

                    If TBAppoggio.Columns.Contains("Dx2a") = True AndAlso .Item("Dx2a") IsNot DBNull.Value Then
                        DataUltimoAccesso = .Item("Dx2a").ToString
                    Else
                        DataUltimoAccesso = String.Empty
                    End If

                    If TBAppoggio.Columns.Contains("Dx3a") = True AndAlso .Item("Dx3a") IsNot DBNull.Value Then
                        ' CInt converts the stored text: "30" gives 30, while a non-numeric value
                        ' throws InvalidCastException, which the Catch reports, leaving HasData
                        ' unchanged.
                        ControlloTrial = CInt(.Item("Dx3a"))
                    Else
                        ' A missing column or a null cell leaves the counter at 0.
                        ControlloTrial = 0
                    End If

                    If TBAppoggio.Columns.Contains("Dx4a") = True AndAlso .Item("Dx4a") IsNot DBNull.Value Then
                        DataInvioRichiestaAttivazione = .Item("Dx4a").ToString
                    Else
                        DataInvioRichiestaAttivazione = String.Empty
                    End If
                End With

                TBAppoggio.Dispose()

                HasData = True
            Else
                HasData = False
            End If
        Catch ex As Exception
            MessageBox.Show(ex.ToString)
        End Try
    End Sub

    Sub Write()
        Dim MioDataset As New DataSet()
        Dim TabellaGenerale As New System.Data.DataTable

        With TabellaGenerale.Columns
            .Add("Dx1a", GetType(System.String))
            .Add("Dx2a", GetType(System.String))
            ' Unlike Read, the counter column is Int32 here, so the embedded schema records it as
            ' an integer.
            .Add("Dx3a", GetType(System.Int32))
            .Add("Dx4a", GetType(System.String))
        End With

        With TabellaGenerale.Rows.Add()
            .Item("Dx1a") = DataInstallazione
            .Item("Dx2a") = DataUltimoAccesso
            .Item("Dx3a") = ControlloTrial
            .Item("Dx4a") = DataInvioRichiestaAttivazione
        End With

        MioDataset.Tables.Add(TabellaGenerale)

        MioDataset.WriteXml(FileName, XmlWriteMode.WriteSchema)

        TabellaGenerale.Dispose()
        MioDataset.Dispose()

        ' As in License.Write, this runs on the finished file, after the DataSet is disposed.
        FunzioniFiles.File.ChangeFileDates(FileName)

        HasData = True
    End Sub

    Public Property HasData As Boolean

    Public Property DataInstallazione As String = String.Empty
    Public Property DataUltimoAccesso As String = String.Empty
    Public Property DataInvioRichiestaAttivazione As String = String.Empty
    ''' <summary>
    ''' The only non-string value that Read and Write exchange with the file.
    ''' </summary>
    Public Property ControlloTrial As Integer
    ''' <summary>
    ''' Neither Read nor Write stores GiorniUtilizzoResiduo or Validita; they exist only in memory
    ''' and keep whatever value other code assigns.
    ''' </summary>
    Public Property GiorniUtilizzoResiduo As Integer
    Public Property FileName As String = String.Empty
    Public Property Validita As ControlloTrialResult
End Class
