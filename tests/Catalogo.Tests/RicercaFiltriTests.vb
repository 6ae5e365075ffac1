Imports System.Reflection
Imports Configurazioni
Imports Xunit

''' <summary>
''' The item search as the main window hosts it: Collezione at the start, Articolo's quick search,
''' sorting and toolbar moves, FILTRA (Parametri) and OPZIONI (ArticoloOpzioni).
''' </summary>
Public Class RicercaFiltriTests

    ''' <summary>
    ''' Instance, Public and NonPublic together let GetMethod find the protected On... handlers of
    ''' Control and DataGridView, which the helpers below call to imitate user input without a real
    ''' keyboard or mouse.
    ''' </summary>
    Private Const Tutti As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' Keys as the keyboard sends them: KeyDown, KeyPress, and the character when not handled.
    ''' </summary>
    Friend Shared Sub Digita(Casella As Control, Testo As String, Optional Inserisci As Boolean = True)
        ' Each character goes through KeyDown and then KeyPress, as typing does, so handlers on
        ' either event see the same sequence a user would produce.
        For Each Carattere As Char In Testo
            ' The key code is the upper-case character's code cast to Keys: for letters, digits
            ' and space these match, e.g. 'l' gives 76, which is Keys.L.
            GetType(Control).GetMethod("OnKeyDown", Tutti).Invoke(Casella, {New KeyEventArgs(CType(AscW(Char.ToUpper(Carattere)), Keys))})
            Dim Premuto As New KeyPressEventArgs(Carattere)
            GetType(Control).GetMethod("OnKeyPress", Tutti).Invoke(Casella, {Premuto})
            ' Only an unhandled KeyPress adds the character, and only when Inserisci is True. With
            ' False, as Mostra uses, the control gets the key events alone and its own handlers
            ' decide what the text becomes.
            If Inserisci AndAlso Not Premuto.Handled Then Casella.Text &= Carattere
        Next
    End Sub

    ''' <summary>
    ''' A mouse click: on a check box it goes through CheckState, as a user's tick does.
    ''' </summary>
    Private Shared Sub Clicca(Casella As Control)
        ' OnClick is invoked directly rather than PerformClick, which exists only on Button, so
        ' the same helper works on the filter check boxes.
        GetType(Control).GetMethod("OnClick", Tutti).Invoke(Casella, {EventArgs.Empty})
    End Sub

    ''' <summary>
    ''' Polls Condizione for up to 10 seconds, pumping messages between tries so the timers of
    ''' Quando, AllApertura and the search run meanwhile. A timeout returns silently, so the
    ''' caller's assertions report the failure.
    ''' </summary>
    Private Shared Sub Attendi(Condizione As Func(Of Boolean))
        Dim Limite As Date = Now.AddSeconds(10)
        Do Until Condizione() OrElse Now > Limite
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Loop
    End Sub

    ''' <summary>
    ''' Runs Azione on the dialog of type T once it shows; the dialog is closed after it if still open.
    ''' </summary>
    Private Shared Sub Quando(Of T As Form)(Azione As Action(Of T))
        ' Polling with a WinForms timer works while a modal dialog is up, because the dialog's
        ' message loop also dispatches Tick. Quando must therefore be called before the code that
        ' shows the dialog.
        Dim Orologio As New Timer With {.Interval = 100}
        AddHandler Orologio.Tick,
            Sub()
                ' The Visible check skips forms of type T that exist but are not yet, or no
                ' longer, shown.
                Dim Finestra As T = Application.OpenForms.OfType(Of T).FirstOrDefault(Function(f) f.Visible)
                If Finestra Is Nothing Then Return
                ' The timer is disposed before Azione runs, so Azione runs only once even if it
                ' pumps messages and another Tick would otherwise arrive. Until a matching form
                ' appears, the timer keeps ticking every 100 ms.
                Orologio.Dispose()
                Try
                    Azione(Finestra)
                Finally
                    ' A dialog still open after Azione, for example one kept open after a message,
                    ' is closed so the test is not left blocked in its modal loop.
                    If Not Finestra.IsDisposed Then Finestra.Close()
                End Try
            End Sub
        Orologio.Start()
    End Sub

    Private Shared Function Pulsante(Finestra As Control, Indice As Integer) As Button
        ' Buttons are found by their text in the current language, taken from the configuration of
        ' the form that holds Finestra, so the lookup follows whatever language the configuration
        ' loads.
        Dim Testo As String = DirectCast(Finestra.FindForm, MyForm).ConfigurazioniSoftware.DescrizioniInLingua(Indice)
        ' The search covers the direct children and one level below them, each parent before its
        ' own children; First throws if no button has that text.
        Return Finestra.Controls.Cast(Of Control).SelectMany(Function(c) c.Controls.Cast(Of Control).Prepend(c)).OfType(Of Button).First(Function(b) b.Text = Testo)
    End Function

    ''' <summary>
    ''' The main window shown as at the start (the update check just done): Collezione opens,
    ''' Digitato is typed in its search and OK chooses the row found.
    ''' </summary>
    Private Shared Function Mostra(Config As ConfigurazioniSoftware, Optional Digitato As String = "") As Avvio.FormPrincipale
        Config.CurrentOptions.DataTestAggiornamenti = Now
        ' Registered before Show, so Collezione is handled whether it opens inside Show or later
        ' while Attendi pumps messages.
        Quando(Of Ricerca.Collezione)(
            Sub(Collezione)
                Digita(Campo(Collezione, "cmbRicerca"), Digitato, False)
                Pulsante(Collezione, 49).PerformClick()
            End Sub)
        Dim Finestra As New Avvio.FormPrincipale With {.ConfigurazioniSoftware = Config}
        Finestra.Show()
        ' Ricerca is not set when Show returns, so the window is returned only once it exists, or
        ' after Attendi's 10 seconds.
        Attendi(Function() Finestra.Ricerca IsNot Nothing)
        Return Finestra
    End Function

    Private Shared Function Titolo(Finestra As Avvio.FormPrincipale) As String
        ' The title is read from the item form's text box bound to C1, which follows the record
        ' the toolbar moves to.
        Return Finestra.Scheda.Controls.OfType(Of MyTextBox).First(Function(c) c.DataField = "C1").Text
    End Function

    Private Shared Function Colonna(Finestra As Avvio.FormPrincipale, Nome As String) As Telerik.WinControls.UI.GridViewDataColumn
        ' Cast assumes every column of the grid is a GridViewDataColumn and throws
        ' InvalidCastException otherwise; First throws if no column has field Nome.
        Return DirectCast(Campo(Finestra.Ricerca, "gridRicerca_NEW"), MyDataGrid_New).Columns.Cast(Of Telerik.WinControls.UI.GridViewDataColumn).First(Function(c) c.FieldName = Nome)
    End Function

    ''' <summary>
    ''' FILTRA with the text row of Autore ticked and Valore typed, then OK, then Annulla if the
    ''' dialog is still open.
    ''' </summary>
    Private Shared Sub FiltraAutore(Finestra As Avvio.FormPrincipale, Valore As String)
        Quando(Of Ricerca.Parametri)(
            Sub(Parametri)
                ' C2 is the Autore field: its filter check is ticked first, then its text box is
                ' filled.
                Clicca(Parametri.Controls.OfType(Of Ricerca.MyCheck_Filtro).First(Function(c) c.DataField = "C2"))
                Parametri.Controls.OfType(Of MyTextBox).First(Function(c) c.DataField = "C2").Text = Valore
                Pulsante(Parametri, 49).PerformClick()
                ' If the dialog is still visible after OK, it presses the button with language
                ' entry 50. Filtra_AnnullaDopoNessunRisultatoNonFiltra relies on this path,
                ' expecting one message and all 20 rows afterwards.
                If Parametri.Visible Then Pulsante(Parametri, 50).PerformClick()
            End Sub)
        ' The dialog is shown by this call, which returns only after the Quando action has closed
        ' it.
        Finestra.Ricerca.FunzioniToolbar("FILTRA")
    End Sub

    <Fact>
    Public Sub Collezione_DigitandoSceglieLaCollezione()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim GestioneCataloghi As New Cataloghi With {.ConfigurazioniSoftware = Config}
            ' A second collection, ARTE, gives the typed "li" a choice; the assertion expects
            ' LIBRI, which Avvia already provides.
            GestioneCataloghi.Save(New CatalogoClass With {.Codice = "ARTE", .Descrizione = "Quadri"})
            Using Finestra As Avvio.FormPrincipale = Mostra(Config, "li")
                Assert.Equal("LIBRI", Finestra.CatalogoSelezionato.Codice)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Articolo_RicercaVeloceRestringeLElenco()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                Assert.Equal(20, Finestra.Ricerca.dvRicerca.Count)
                ' The list starts below the search panel, not under it.
                Assert.True(DirectCast(Campo(Finestra.Ricerca, "gridRicerca_NEW"), Control).Top >= DirectCast(Campo(Finestra.Ricerca, "panelRicerca"), Control).Bottom)
                ' "libro 1" matches Libro 1 and Libro 10 to 19 regardless of case: 1 + 10 = 11 of
                ' the 20 rows.
                Digita(Campo(Finestra.Ricerca, "txtRicerca"), "libro 1")
                ' Filtering does not happen at once, so the count is read only after it drops
                ' below 20.
                Attendi(Function() Finestra.Ricerca.dvRicerca.Count < 20)
                Assert.Equal(11, Finestra.Ricerca.dvRicerca.Count)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' With no collection to list, OK chooses nothing.
    ''' </summary>
    <Fact>
    Public Sub Collezione_OKSenzaCollezioniNonSceglie()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim GestioneCataloghi As New Cataloghi With {.ConfigurazioniSoftware = Config}
            ' Emptying the saved collections table leaves Collezione nothing to list.
            GestioneCataloghi.LoadTable()
            GestioneCataloghi.dtArchivio.Rows.Clear()
            GestioneCataloghi.SaveTable()
            Config.CurrentOptions.DataTestAggiornamenti = Now
            Dim Aperta As Boolean
            Quando(Of Ricerca.Collezione)(
                Sub(Collezione)
                    Aperta = True
                    Pulsante(Collezione, 49).PerformClick()
                End Sub)
            Using Finestra As New Avvio.FormPrincipale With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' Aperta is checked too because without it the wait would end at once, before
                ' Collezione had even opened.
                Attendi(Function() Aperta AndAlso Not Application.OpenForms.OfType(Of Ricerca.Collezione).Any)
                Assert.True(Aperta)
                Assert.Null(Finestra.CatalogoSelezionato)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' An arrow puts no character in the search box: the list stays as its text filters it.
    ''' </summary>
    <Fact>
    Public Sub Articolo_FrecciaNonCambiaLaRicerca()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                Dim Casella As Control = Campo(Finestra.Ricerca, "txtRicerca")
                Digita(Casella, "libro 1")
                ' A KeyDown alone, with no KeyPress, is what an arrow key sends, so no character
                ' is added.
                GetType(Control).GetMethod("OnKeyDown", Tutti).Invoke(Casella, {New KeyEventArgs(Keys.Left)})
                ' Any pending search runs when the search debounce timer fires, so the wait ends
                ' only once the timer has stopped. The count then shows the final state of the
                ' list.
                Attendi(Function() Not Campo(Of Timer)(Finestra.Ricerca, "SearchDebounceTimer").Enabled)
                Assert.Equal(11, Finestra.Ricerca.dvRicerca.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Articolo_OrdinaEScorreAprendoLaScheda()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                ' Sorted on Titolo as text, "Libro 9" is last; on Prezzo, 20 is.
                Finestra.Ricerca.FunzioniToolbar("ULTIMO")
                Assert.Equal("Libro 9", Titolo(Finestra))
                ' C5 is Prezzo: sorted numerically on it, the order runs 1 to 20, so ULTIMO lands
                ' on Libro 20.
                DirectCast(Campo(Finestra.Ricerca, "cmbSort"), MyComboBox).SelectedValue = "C5"
                Finestra.Ricerca.FunzioniToolbar("ULTIMO")
                Assert.Equal("Libro 20", Titolo(Finestra))
                Finestra.Ricerca.FunzioniToolbar("PRECEDENTE")
                ' One step back from Libro 20 is record 19, so under the Prezzo sort the codes
                ' follow the same order as the prices.
                Assert.Equal(19, Finestra.Scheda.Codice)
                Finestra.Ricerca.FunzioniToolbar("PRIMO")
                ' PRIMO then SUCCESSIVO gives the second lowest price, that is, Libro 2.
                Finestra.Ricerca.FunzioniToolbar("SUCCESSIVO")
                Assert.Equal("Libro 2", Titolo(Finestra))

                ' A click on the Titolo header sorts on it and syncs the sort combo.
                Dim Griglia As DataGridView = Campo(Campo(Finestra.Ricerca, "gridRicerca_NEW"), "Grid")
                ' The header is found through the column bound to C1 rather than by its position,
                ' since column order can change.
                Dim Indice As Integer = Griglia.Columns.Cast(Of DataGridViewColumn).First(Function(c) c.DataPropertyName = "C1").Index
                ' Row index -1 marks the header row, and the left button with one click is what a
                ' user's click on the header raises.
                GetType(DataGridView).GetMethod("OnColumnHeaderMouseClick", Tutti).Invoke(Griglia, {New DataGridViewCellMouseEventArgs(Indice, -1, 1, 1, New MouseEventArgs(MouseButtons.Left, 1, 1, 1, 0))})
                Assert.Equal("C1", DirectCast(Campo(Finestra.Ricerca, "cmbSort"), MyComboBox).SelectedValue)
                Finestra.Ricerca.FunzioniToolbar("ULTIMO")
                ' After the header click the sort is back on text, so Libro 9 is last again.
                Assert.Equal("Libro 9", Titolo(Finestra))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Filtra_FiltraSulValoreDiUnCampo()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                FiltraAutore(Finestra, "Autore 1")
                ' Autore is n mod 3: 1, 4, 7, 10, 13, 16, 19.
                Assert.Equal(7, Finestra.Ricerca.dvRicerca.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Filtra_AnnullaDopoNessunRisultatoNonFiltra()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                FiltraAutore(Finestra, "Nessuno")
                ' A filter that finds no author yields exactly one message.
                Assert.Single(Amb.Messaggi)
                Assert.Equal(20, Finestra.Ricerca.dvRicerca.Count)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Filtra_DallaDataComprendeLeSchedeDelGiorno()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 20)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                ' Rows.Find looks record 5 up by primary key. Today is midnight of the current
                ' day.
                Finestra.GestioneArchivi.dtGestioneGlobale.Rows.Find(5)("C6") = Today
                Quando(Of Ricerca.Parametri)(
                    Sub(Parametri)
                        Clicca(Parametri.Controls.OfType(Of Ricerca.MyCheck_Filtro).First(Function(c) c.DataField = "C6"))
                        Dim Da As MyDateBox = Parametri.Controls.OfType(Of MyPanel).SelectMany(Function(p) p.Controls.OfType(Of MyDateBox)).First(Function(d) d.Tag.ToString = "DATA-DA")
                        ' The start is set to one second after now, later than record 5's midnight
                        ' time on the same day. The test then expects record 5 alone, so the start
                        ' date is compared by day.
                        Da.Value = Now.AddSeconds(1)
                        Pulsante(Parametri, 49).PerformClick()
                    End Sub)
                Finestra.Ricerca.FunzioniToolbar("FILTRA")
                Assert.Empty(Amb.Messaggi)
                ' Single fails if any record other than 5 passes the filter.
                Assert.Equal(5, Finestra.Ricerca.dvRicerca.Cast(Of DataRowView).Single()("Codice"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Filtra_RigaDiUnaGrigliaSiSpuntaESiToglie()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                ' A grid with a list column on the item form gives Parametri a GRID-COMBO row.
                Dim Griglia As New MyDataGrid With {.Tag = 8}
                Dim Prestito As New MyDataGridTextColumn With {.DataField = "C8T1", .Tag = 8}
                Prestito.ValueItems.Values.Add(New C1.Win.C1TrueDBGrid.ValueItem With {.Value = "Mario", .DisplayValue = "Mario"})
                Prestito.ValueItems.Presentation = C1.Win.C1TrueDBGrid.PresentationEnum.ComboBox
                Griglia.Columns.Add(Prestito)
                Finestra.Scheda.Controls.Add(Griglia)
                ' The results are kept in locals and asserted after the dialog closes, because an
                ' exception inside the timer's action would not fail the test method directly.
                Dim Abilitata, Disabilitata As Boolean
                Quando(Of Ricerca.Parametri)(
                    Sub(Parametri)
                        Dim Spunta As Ricerca.MyCheck_Filtro = Parametri.Controls.OfType(Of Ricerca.MyCheck_Filtro).First(Function(c) c.Tag.ToString = "GRID-COMBO")
                        Clicca(Spunta)
                        Abilitata = Spunta.ObjCollegato.Enabled
                        ' A second click unticks the box, so the two flags check both directions
                        ' of the linked control's Enabled.
                        Clicca(Spunta)
                        Disabilitata = Not Spunta.ObjCollegato.Enabled
                    End Sub)
                Finestra.Ricerca.FunzioniToolbar("FILTRA")
                Assert.True(Abilitata)
                Assert.True(Disabilitata)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Articolo_PrimaSchedaInCatalogoVuoto()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                ' This works on an empty collection: the first saved record must show in the list
                ' and be reachable with PRIMO as code 1.
                Pulsante(Finestra.Scheda, 30).PerformClick()
                Finestra.Scheda.Controls.OfType(Of MyTextBox).First(Function(c) c.DataField = "C1").Text = "Primo"
                Finestra.Scheda.Salva()
                Assert.Equal(1, Finestra.Ricerca.dvRicerca.Count)
                Finestra.Ricerca.FunzioniToolbar("PRIMO")
                Assert.Equal(1, Finestra.Scheda.Codice)
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub Opzioni_NascondeUnaColonnaELaSalva()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 5)
            Amb.LIBRIConFoto(Config)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                Quando(Of Ricerca.ArticoloOpzioni)(
                    Sub(Opzioni)
                        Dim Campi As DataTable = Campo(Opzioni, "dtExportCampi")
                        ' Row Codice 2 of the dialog's field table stands for field C2, which the
                        ' assertions below expect hidden.
                        Campi.Select("Codice = 2")(0)("Visible") = False
                        Pulsante(Opzioni, 49).PerformClick()
                    End Sub)
                Finestra.Ricerca.FunzioniToolbar("OPZIONI")
                Assert.False(Colonna(Finestra, "C2").IsVisible)
                Assert.True(Colonna(Finestra, "C1").IsVisible)
                ' The photo file names stay hidden behind their thumbnails.
                Assert.False(Colonna(Finestra, "Foto").IsVisible)
                Assert.False(Colonna(Finestra, "Foto2").IsVisible)
                ' A fresh Cataloghi reads LIBRI back from storage, so the hidden field list is
                ' checked as saved, not as held in memory.
                Assert.Equal({2}, New Cataloghi With {.ConfigurazioniSoftware = Config}.GetCatalogo("LIBRI").RicercaCampiNotVisible)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A photo percentage the box takes (10 to 500) and the page break are saved; the thumbnails
    ''' made at the old percentage are deleted.
    ''' </summary>
    <Fact>
    Public Sub Opzioni_SalvaPercentualeFotoESaltoPagina()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 5)
            Amb.LIBRIConFoto(Config)
            Using Finestra As Avvio.FormPrincipale = Mostra(Config)
                Dim Miniatura As String = IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Foto_Ricerca", "1.png")
                ' An empty file stands in for a thumbnail made at the old percentage; after OK it
                ' must be gone.
                IO.File.WriteAllText(Miniatura, String.Empty)
                Quando(Of Ricerca.ArticoloOpzioni)(
                    Sub(Opzioni)
                        ' 20 lies within the 10 to 500 range the box takes, so it is saved.
                        Campo(Of MyNumericBox)(Opzioni, "txtImmaginePerc").Text = "20"
                        Campo(Of MyNumericBox)(Opzioni, "txtSaltoPagina").Text = "3"
                        Pulsante(Opzioni, 49).PerformClick()
                    End Sub)
                Finestra.Ricerca.FunzioniToolbar("OPZIONI")
                Dim Libri As CatalogoClass = New Cataloghi With {.ConfigurazioniSoftware = Config}.GetCatalogo("LIBRI")
                Assert.Equal(20, Libri.RicercaFotoPerc)
                Assert.Equal(3, Libri.ExcelSaltoPagina)
                Assert.False(IO.File.Exists(Miniatura))
            End Using
        End Using
    End Sub

End Class
