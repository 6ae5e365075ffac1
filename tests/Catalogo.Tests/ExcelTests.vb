Imports System.Reflection
Imports Configurazioni
Imports NPOI.SS.UserModel
Imports NPOI.XSSF.UserModel
Imports Xunit

Public Class ExcelTests

    <Fact>
    Public Sub ExcelDallaRicerca_SalvaIntestazioniEValoriDellaGriglia()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 4)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "griglia.xlsx", Sub() Finestra.Ricerca.FunzioniToolbar("EXCEL"))

                Dim Foglio As ISheet = Leggi(File).GetSheetAt(0)
                Dim Intestazioni As List(Of String) = Enumerable.Range(0, Foglio.GetRow(0).LastCellNum).Select(Function(c) Testo(Foglio, 0, c)).ToList
                Assert.Equal({"Titolo", "Autore", "Editore", "Genere", "Prezzo", "Data acquisto", "Letto"}, Intestazioni)
                For i As Integer = 0 To Finestra.Ricerca.dvRicerca.Count - 1
                    Dim Scheda As DataRowView = Finestra.Ricerca.dvRicerca(i)
                    Assert.Equal(Scheda("C1").ToString, Testo(Foglio, i + 1, Intestazioni.IndexOf("Titolo")))
                    Assert.Equal(CDbl(Scheda("C5")), Foglio.GetRow(i + 1).GetCell(Intestazioni.IndexOf("Prezzo")).NumericCellValue)
                    Assert.Equal(If(CBool(Scheda("C7")), "X", "-"), Testo(Foglio, i + 1, Intestazioni.IndexOf("Letto")))
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EsportaCollezione_SalvaTitoliValoriEFotoDiOgniScheda()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            ' The collection keeps photos; records 1 and 2 have theirs in Dati\LIBRI\Foto\.
            Amb.LIBRIConFoto(Config)
            Dim Archivio As New Archivi With {.ConfigurazioniSoftware = Config}
            Archivio.GeneraArchivioCompleto("LIBRI")
            IO.Directory.CreateDirectory(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Foto"))
            For Codice As Integer = 1 To 2
                Using Immagine As New Bitmap(40, 30)
                    Immagine.Save(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Foto", Codice & ".png"), Imaging.ImageFormat.Png)
                End Using
                Archivio.Gestione_List(1).Rows.Find(Codice)("Foto") = Codice & ".png"
            Next
            Archivio.SaveTable("LIBRI", Archivio.Gestione_List(1))

            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "collezione.xlsx", Sub() EsportaConOK(Finestra, Nothing))

                Dim Foglio As XSSFSheet = CType(Leggi(File).GetSheetAt(0), XSSFSheet)
                Dim Titoli As Dictionary(Of String, Integer) = RigheDelTitolo(Foglio, "Titolo")
                Assert.Equal({"Libro 1", "Libro 2", "Libro 3"}, Titoli.Keys.OrderBy(Function(t) t))
                Assert.Equal({"Autore 0", "Autore 1", "Autore 2"}, RigheDelTitolo(Foglio, "Autore").Keys.OrderBy(Function(t) t))
                Assert.Equal({"1", "2", "3"}, RigheDelTitolo(Foglio, "Prezzo").Keys.OrderBy(Function(t) t))
                Dim Foto = Foglio.GetDrawingPatriarch.GetShapes.OfType(Of XSSFPicture).ToList
                Assert.Equal({Titoli("Libro 1"), Titoli("Libro 2")}, Foto.Select(Function(f) f.ClientAnchor.Row1).OrderBy(Function(r) r))
                ' Each item's rows are as tall as its photo, which ends above the next item.
                For Each Immagine As XSSFPicture In Foto
                    Assert.DoesNotContain(Titoli.Values, Function(r) r > Immagine.ClientAnchor.Row1 AndAlso r <= Immagine.ClientAnchor.Row2)
                Next
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub EsportaCollezione_CampiSaltatiNonLascianoRigheVuote()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                ' Record 1 has no number, date or yes/no; blank fields are not printed.
                Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Find(1)("C5") = DBNull.Value
                Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Find(1)("C7") = DBNull.Value
                Dim File As String = SalvaDalDesigner(Amb, "vuoti.xlsx", Sub() EsportaConOK(Finestra, False))

                Dim Foglio As ISheet = Leggi(File).GetSheetAt(0)
                For Riga As Integer = 0 To Foglio.LastRowNum
                    Assert.NotEqual(String.Empty, Testo(Foglio, Riga, 0))
                Next
                Assert.Equal(2 + 4, Foglio.LastRowNum + 1)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub StampaCampiVuoti_SiSalvaAncheSenzaFoto()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 1)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "campivuoti.xlsx", Sub() EsportaConOK(Finestra, True))

                Assert.True(Config.CurrentOptions.HasBlankFields)
                Assert.Equal({String.Empty}, RigheDelTitolo(Leggi(File).GetSheetAt(0), "Editore").Keys)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Blank fields printed, and the date and yes/no fields not to be published: they are left out.
    ''' </summary>
    <Fact>
    Public Sub StampaCampiVuoti_NonEsportaICampiNonPubblicati()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 1)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "nonpubblicati.xlsx", Sub() EsportaConOK(Finestra, True,
                    Sub(Parametri)
                        For Each Riga As DataRow In Campo(Of DataTable)(Parametri, "dtWebCampi").Select("Codice IN ('C6', 'C7')")
                            Riga("Pubblica") = False
                        Next
                    End Sub))

                Dim Foglio As ISheet = Leggi(File).GetSheetAt(0)
                Assert.Equal({"Libro 1"}, RigheDelTitolo(Foglio, "Titolo").Keys)
                Assert.Empty(RigheDelTitolo(Foglio, "Data acquisto"))
                Assert.Empty(RigheDelTitolo(Foglio, "Letto"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A field moved into the sort order and back leaves the order's blank node; the export runs.
    ''' </summary>
    <Fact>
    Public Sub EsportaCollezione_OrdinamentoSvuotatoEsporta()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "ordine.xlsx", Sub() EsportaConOK(Finestra, Nothing,
                    Sub(Parametri)
                        Dim Campi As TreeView = Campo(Parametri, "tvwCampi"), Ordine As TreeView = Campo(Parametri, "tvwOrdine")
                        Campi.SelectedNode = Campi.Nodes(0)
                        Campo(Of MyButton)(Parametri, "btnOrdineAggiungi").PerformClick()
                        Ordine.SelectedNode = Ordine.Nodes(0)
                        Campo(Of MyButton)(Parametri, "btnOrdineRimuovi").PerformClick()
                    End Sub))

                Assert.Equal({"Libro 1", "Libro 2"}, RigheDelTitolo(Leggi(File).GetSheetAt(0), "Titolo").Keys.OrderBy(Function(t) t))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Loans (LIBRI's TABELLA field Prestiti) entered in the item form of two items are kept in
    ''' their files, shown again after a restart, and exported under their column's title.
    ''' </summary>
    <Fact>
    Public Sub Prestiti_SalvatiRilettiEdEsportati()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                For Each Prestito As KeyValuePair(Of Integer, String) In New Dictionary(Of Integer, String) From {{1, "Mario"}, {2, "Luigi"}}
                    Finestra.Scheda.Apri(Prestito.Key)
                    Prestiti(Finestra).Table.Rows.Add(Prestito.Value, New Date(2026, 12, 1))
                    Finestra.Scheda.Salva()
                Next
            End Using
            Assert.True(IO.File.Exists(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Tabelle", "T08_C1.xml")))

            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Finestra.Scheda.Apri(2)
                Assert.Equal("Luigi", Assert.Single(Prestiti(Finestra).Cast(Of DataRowView))("C1"))
                Dim Foglio As ISheet = Leggi(SalvaDalDesigner(Amb, "prestiti.xlsx", Sub() EsportaConOK(Finestra, Nothing))).GetSheetAt(0)
                Dim Prestati As New List(Of String)
                For Riga As Integer = 0 To Foglio.LastRowNum
                    If Testo(Foglio, Riga, 0) = "Prestato a" Then Prestati.Add(Testo(Foglio, Riga + 1, 0))
                Next
                Assert.Equal({"Luigi", "Mario"}, Prestati.OrderBy(Function(p) p))

                ' The last loan deleted through its row's button (the question answered Yes) takes its file away.
                Dim Griglia As MyDataGrid = Finestra.Scheda.Controls.OfType(Of MyDataGrid).Single
                Griglia.CreateControl()
                Dim Cella As DataGridViewCell = Griglia.Rows(0).Cells(Griglia.Columns.Count - 1)
                GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(Griglia, {New DataGridViewCellEventArgs(Cella.ColumnIndex, 0)})
                Assert.Single(Amb.Messaggi)
                Finestra.Scheda.Salva()
                Assert.False(IO.File.Exists(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Tabelle", "T08_C2.xml")))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A date the column cannot take, typed into a loan, is told and not written; the item's
    ''' valid loan is, and the next item opens.
    ''' </summary>
    <Fact>
    Public Sub Prestiti_DataErrataSegnalataENonSalvata()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Finestra.Scheda.Apri(1)
                Prestiti(Finestra).Table.Rows.Add("Mario", New Date(2026, 12, 1))
                Dim Griglia As MyDataGrid = Finestra.Scheda.Controls.OfType(Of MyDataGrid).Single
                Griglia.CreateControl()
                Griglia.CurrentCell = Griglia.Rows(0).Cells(2)
                Griglia.BeginEdit(True)
                Griglia.EditingControl.Text = "45/99/2025"
                Finestra.Scheda.Salva()
                Finestra.Scheda.Apri(2)
                Assert.Contains("45/99/2025", Assert.Single(Amb.Messaggi))
            End Using
            Dim Salvati As New DataSet
            Salvati.ReadXml(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Tabelle", "T08_C1.xml"))
            Dim Prestito As DataRow = Assert.Single(Salvati.Tables(0).Rows.Cast(Of DataRow))
            Assert.Equal("Mario", Prestito("C1"))
            Assert.Equal(New Date(2026, 12, 1), Prestito("C2"))
            Assert.True(Prestito.IsNull("C3"))
        End Using
    End Sub

    ''' <summary>
    ''' With photos, the photo percentage box emptied: the export runs at the percentage kept.
    ''' </summary>
    <Fact>
    Public Sub EsportaCollezione_PercentualeFotoVuotaEsporta()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 1)
            Amb.LIBRIConFoto(Config)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim File As String = SalvaDalDesigner(Amb, "percentuale.xlsx", Sub() EsportaConOK(Finestra, Nothing, Sub(Parametri) Campo(Of MyNumericBox)(Parametri, "txtImmaginePerc").Text = String.Empty))

                Assert.Equal({"Libro 1"}, RigheDelTitolo(Leggi(File).GetSheetAt(0), "Titolo").Keys)
                Assert.Equal(100, Config.CurrentOptions.ImmagineDimensionePerc)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A sheet holds rows 0 to 65535. Record 1 lends so often that the sheet ends in record 2's
    ''' fields (65525 loans) or where its loans start (65524): record 2 moves whole to sheet 2, its
    ''' loan once, and record 1 keeps its last loan (row 5 + Quanti).
    ''' </summary>
    <Theory>
    <InlineData(65525)>
    <InlineData(65524)>
    Public Sub EsportaCollezione_NuovoFoglioDentroUnaScheda(Quanti As Integer)
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Libro As SpreadsheetGear.IWorkbook = EsportaConPrestiti(Amb, Finestra, Quanti, Nothing)
                Assert.Equal("Prestito " & Quanti, Libro.Worksheets(0).Cells(5 + Quanti, 0).Value)
                Dim Foglio2 As SpreadsheetGear.IWorksheet = Libro.Worksheets(1)
                Assert.Equal("Libro 2", Foglio2.Cells(0, 1).Value)
                Assert.Equal(1, Enumerable.Range(0, 20).Count(Function(r) "Luigi".Equals(Foglio2.Cells(r, 0).Value)))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With photos, each record ends with a row that makes room for its photo. When that row of
    ''' record 2 is past the sheet's end, record 2 moves whole to sheet 2, and record 3 follows once.
    ''' </summary>
    <Fact>
    Public Sub EsportaCollezione_NuovoFoglioAllaRigaDelleFoto()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Amb.LIBRIConFoto(Config)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                ' Record 1's rows end with its photo row at 65526, record 2's at 65535, the sheet's last.
                Dim Libro As SpreadsheetGear.IWorkbook = EsportaConPrestiti(Amb, Finestra, 65520, Sub(Parametri) Campo(Of MyCheckBox)(Parametri, "chkImmagineDestra").Checked = True)
                Dim Foglio2 As SpreadsheetGear.IWorksheet = Libro.Worksheets(1)
                Dim Titoli As List(Of Object) = Enumerable.Range(0, 20).Select(Function(r) Foglio2.Cells(r, 2).Value).Where(Function(v) v IsNot Nothing AndAlso v.ToString.StartsWith("Libro")).ToList
                Assert.Equal({"Libro 2", "Libro 3"}, Titoli)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Record 2 lends to Luigi and record 1 has Quanti loans; the collection is exported without
    ''' blank fields and the workbook shown is returned. Record 1 fills 4 field rows, a blank row,
    ''' the titles and its loans; record 2, saved with the form's date, 5 field rows, then its loan.
    ''' </summary>
    Private Shared Function EsportaConPrestiti(Amb As Ambiente, Finestra As Avvio.FormPrincipale, Quanti As Integer, Prima As Action(Of Ricerca.Parametri)) As SpreadsheetGear.IWorkbook
        Finestra.Scheda.Apri(2)
        Prestiti(Finestra).Table.Rows.Add("Luigi", New Date(2026, 12, 1))
        Finestra.Scheda.Salva()
        Dim Molti As DataTable = Prestiti(Finestra).Table.Clone
        For n As Integer = 1 To Quanti
            Molti.Rows.Add("Prestito " & n)
        Next
        Molti.WriteXml(IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Tabelle", Molti.TableName & "_C1.xml"), XmlWriteMode.WriteSchema)
        Dim Libro As SpreadsheetGear.IWorkbook = Nothing
        Using Orologio As Timer = AlComparire(Of SpreadsheetGear.Windows.Forms.WorkbookDesigner)(
                Sub(Designer)
                    Libro = Designer.Workbook
                    Designer.Close()
                End Sub)
            EsportaConOK(Finestra, False, Prima)
        End Using
        Return Libro
    End Function

    Private Shared Function Prestiti(Finestra As Avvio.FormPrincipale) As DataView
        Return CType(Finestra.Scheda.Controls.OfType(Of MyDataGrid).Single.DataSource, DataView)
    End Function

    ''' <summary>
    ''' Runs Azione, which opens the workbook window; the workbook it shows is saved as the user
    ''' saves it, and the window closed.
    ''' </summary>
    Private Shared Function SalvaDalDesigner(Amb As Ambiente, Nome As String, Azione As Action) As String
        Dim File As String = IO.Path.Combine(Amb.Cartella, Nome)
        Using Orologio As Timer = AlComparire(Of SpreadsheetGear.Windows.Forms.WorkbookDesigner)(
                Sub(Designer)
                    Designer.Workbook.SaveAs(File)
                    Designer.Close()
                End Sub)
            Azione()
        End Using
        Assert.True(IO.File.Exists(File))
        Return File
    End Function

    ''' <summary>
    ''' The main window's "Esporta in Excel": the EXPORT form confirmed with OK, its "print blank
    ''' fields" box set first unless StampaBlank is Nothing, and Prima run first when given. The
    ''' form is closed if it is still open after OK.
    ''' </summary>
    Private Shared Sub EsportaConOK(Finestra As Avvio.FormPrincipale, StampaBlank As Boolean?, Optional Prima As Action(Of Ricerca.Parametri) = Nothing)
        Using Orologio As Timer = AlComparire(Of Ricerca.Parametri)(
                Sub(Parametri)
                    Try
                        If StampaBlank.HasValue Then Campo(Of MyCheckBox)(Parametri, "chkStampaBlank").Checked = StampaBlank.Value
                        If Prima IsNot Nothing Then Prima(Parametri)
                        Campo(Of MyButton)(Parametri, "btnOK").PerformClick()
                    Finally
                        If Not Parametri.IsDisposed Then Parametri.Close()
                    End Try
                End Sub)
            Finestra.Esporta()
        End Using
    End Sub

    ''' <summary>
    ''' Calls Azione once with the first shown form of type T, from a timer started now.
    ''' </summary>
    Private Shared Function AlComparire(Of T As Form)(Azione As Action(Of T)) As Timer
        Dim Orologio As New Timer With {.Interval = 300}
        AddHandler Orologio.Tick, Sub()
                                      Dim Aperta As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                                      If Aperta Is Nothing Then Return
                                      Orologio.Stop()
                                      Azione(Aperta)
                                  End Sub
        Orologio.Start()
        Return Orologio
    End Function

    Private Shared Function Leggi(File As String) As XSSFWorkbook
        Using Flusso As New IO.FileStream(File, IO.FileMode.Open, IO.FileAccess.Read)
            Return New XSSFWorkbook(Flusso)
        End Using
    End Function

    Private Shared Function Testo(Foglio As ISheet, Riga As Integer, Colonna As Integer) As String
        Dim Cella As ICell = Foglio.GetRow(Riga)?.GetCell(Colonna)
        Return If(Cella Is Nothing, String.Empty, Cella.ToString)
    End Function

    ''' <summary>
    ''' Each value written beside the title Titolo, with the row it is on.
    ''' </summary>
    Private Shared Function RigheDelTitolo(Foglio As ISheet, Titolo As String) As Dictionary(Of String, Integer)
        Dim Valori As New Dictionary(Of String, Integer)
        For Riga As Integer = 0 To Foglio.LastRowNum
            For Colonna As Integer = 0 To If(Foglio.GetRow(Riga)?.LastCellNum, 0)
                If Testo(Foglio, Riga, Colonna) = Titolo Then Valori.Add(Testo(Foglio, Riga, Colonna + 1), Riga)
            Next
        Next
        Return Valori
    End Function

End Class
