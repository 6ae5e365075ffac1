Imports Configurazioni
Imports Xunit

Public Class RicercaTests

    <Fact>
    Public Sub Catalogo_ElencaLeSchedeESalvaLaScheda()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 60)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Assert.Equal(60, Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Count)
                Assert.Equal(60, Finestra.Ricerca.dvRicerca.Count)

                Finestra.Scheda.Apri(55)
                Dim Titolo As MyTextBox = Finestra.Scheda.Controls.OfType(Of MyTextBox).First(Function(c) c.DataField = "C1")
                Assert.Equal("Libro 55", Titolo.Text)
                Titolo.Text = "Libro cambiato"
                Finestra.Scheda.Salva()

                Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
                Riletto.GeneraArchivioCompleto("LIBRI")
                Assert.Equal("Libro cambiato", Riletto.Gestione_List(2).Rows.Find(55)("C1"))
                Assert.Equal("Libro cambiato", Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Find(55)("C1"))
            End Using
        End Using
    End Sub

End Class
