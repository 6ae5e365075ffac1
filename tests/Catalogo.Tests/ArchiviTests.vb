Imports Configurazioni
Imports Xunit

''' <summary>
''' Each test builds a catalogue through Ambiente, drives the item form of the main window, then
''' reads LIBRI again with a new Archivi, so the checks cover what Salva wrote to the files and not
''' only the tables in memory.
''' </summary>
Public Class RicercaTests

    <Fact>
    Public Sub Catalogo_ElencaLeSchedeESalvaLaScheda()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 60)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                ' Sixty items were added and both counts are 60, so the search view starts
                ' unfiltered over the whole global table.
                Assert.Equal(60, Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Count)
                Assert.Equal(60, Finestra.Ricerca.dvRicerca.Count)

                Finestra.Scheda.Apri(55)
                ' The title is the text box bound to field C1; First takes the first such box
                ' among the item form's controls.
                Dim Titolo As MyTextBox = Finestra.Scheda.Controls.OfType(Of MyTextBox).First(Function(c) c.DataField = "C1")
                Assert.Equal("Libro 55", Titolo.Text)
                Titolo.Text = "Libro cambiato"
                Finestra.Scheda.Salva()

                Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
                Riletto.GeneraArchivioCompleto("LIBRI")
                ' Rows.Find(55) looks the item up by the table's primary key, here in the archive
                ' read again from disk.
                Assert.Equal("Libro cambiato", Riletto.Gestione_List(2).Rows.Find(55)("C1"))
                ' The window's own global table must carry the change too, not only the saved
                ' file.
                Assert.Equal("Libro cambiato", Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Find(55)("C1"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Prezzo (NUMERO, ValoreMax 99999, 2 decimals) takes a typed decimal price, and an opened
    ''' item's price survives leaving the box and Salva.
    ''' </summary>
    <Fact>
    Public Sub Scheda_PrezzoDigitatoESalvato()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Prezzo As MyNumericBox = Finestra.Scheda.Controls.OfType(Of MyNumericBox).Single(Function(c) c.DataField = "C5")
                ' OnLostFocus is protected, so reflection raises it to act as if the user left the
                ' box without moving real focus.
                Dim Esci As Reflection.MethodInfo = GetType(Control).GetMethod("OnLostFocus", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic)
                Finestra.Scheda.Apri(1)
                Prezzo.Text = String.Empty
                ' The separator comes from the current culture, so the typed text parses as 12.5
                ' on any machine's locale.
                RicercaFiltriTests.Digita(Prezzo, "12" & Globalization.CultureInfo.CurrentCulture.NumberFormat.NumberDecimalSeparator & "50")
                Esci.Invoke(Prezzo, {EventArgs.Empty})
                Finestra.Scheda.Salva()
                ' Opening item 2 and then item 1 reloads the box from the saved row, so the check
                ' sees the stored price and not the typed text.
                Finestra.Scheda.Apri(2)
                Finestra.Scheda.Apri(1)
                Assert.Equal(12.5, CDbl(Prezzo.Text))
                ' Leaving the box and saving a second time checks that the reloaded value is
                ' written back unchanged.
                Esci.Invoke(Prezzo, {EventArgs.Empty})
                Finestra.Scheda.Salva()
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            Assert.Equal(12.5, Riletto.dtGestioneGlobale.Rows.Find(1)("C5"))
        End Using
    End Sub

    ''' <summary>
    ''' An opened item with no Editore and Genere shows them empty after an item that has them, and
    ''' Salva writes none of the other item's values into it.
    ''' </summary>
    <Fact>
    Public Sub Scheda_ApertaNonTieneIValoriDellaPrecedente()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Dim Archivio As New Archivi With {.ConfigurazioniSoftware = Config}
            Archivio.GeneraArchivioCompleto("LIBRI")
            ' Only item 1 gets Editore and Genere, and SaveTable stores them before the window
            ' opens and loads LIBRI.
            Archivio.Gestione_List(1).Rows.Find(1)("C3") = "Einaudi"
            Archivio.Gestione_List(1).Rows.Find(1)("C4") = "Romanzo"
            Archivio.SaveTable("LIBRI", Archivio.Gestione_List(1))
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Combo = Function(Campo As String) Finestra.Scheda.Controls.OfType(Of MyComboBox).Single(Function(c) c.DataField = Campo)
                Finestra.Scheda.Apri(1)
                Assert.Equal("Einaudi", Combo("C3").Text)
                ' Opening item 2 right after item 1 is the case under test: its combos must be
                ' cleared and not keep Einaudi.
                Finestra.Scheda.Apri(2)
                Assert.Equal(String.Empty, Combo("C3").Text)
                Assert.Equal(String.Empty, Combo("C4").Text)
                Finestra.Scheda.Salva()
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            ' Joining both fields' ToString turns DBNull into an empty string, so one check covers
            ' both fields being blank or null.
            Assert.Equal(String.Empty, Riletto.dtGestioneGlobale.Rows.Find(2)("C3").ToString & Riletto.dtGestioneGlobale.Rows.Find(2)("C4").ToString)
        End Using
    End Sub

End Class
