Imports Configurazioni
Imports Xunit

''' <summary>
''' The shared settings' helpers: reading an XML file into tables, a catalogue's fields, the
''' waiting form, laying out, filling and saving a form whose panel holds other containers.
''' </summary>
Public Class ConfigurazioniTests

    <Fact>
    Public Sub FastOpenXml_FileMancanteNonCaricaNulla()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Tabella As New DataTable("Valori")
            Tabella.Columns.Add("Codice", GetType(String))
            Config.FastOpenXml(New List(Of DataTable) From {Tabella}, Config.PercorsoFilesDB & "Mancante.xml")
            Assert.Equal(0, Tabella.Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' A decimal value read into a Double or Single column, with its sign on the decimals too.
    ''' </summary>
    <Theory>
    <InlineData(GetType(Double), "-12,5", -12.5)>
    <InlineData(GetType(Single), "2,75", 2.75)>
    Public Sub FastOpenXml_LeggeIDecimali(Tipo As Type, Testo As String, Atteso As Double)
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim File As String = Config.PercorsoFilesDB & "Importi.xml"
            IO.File.WriteAllText(File, "<NewDataSet><Importi><Valore>" & Testo & "</Valore></Importi></NewDataSet>")
            Dim Tabella As New DataTable("Importi")
            Tabella.Columns.Add("Valore", Tipo)
            Config.FastOpenXml(New List(Of DataTable) From {Tabella}, File)
            Assert.Equal(Atteso, CDbl(Tabella.Rows(0)("Valore")))
        End Using
    End Sub

    ''' <summary>
    ''' The fields of a new catalogue without files, and of one whose definitions file has the
    ''' name with spaces.
    ''' </summary>
    <Fact>
    Public Sub Struttura_CaricaSenzaDefinizioniEConNomeConSpazi()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Struttura As New CataloghiStruttura With {.ConfigurazioniSoftware = Config}
            Assert.Empty(Struttura.Load("NUOVO"))

            IO.File.Copy(Config.PercorsoFilesDB & "LIBRI.xml", Config.PercorsoFilesDB & "MIEI_LIBRI.xml")
            IO.File.Copy(Config.PercorsoFilesDB & "LIBRI DefinizioneCampi.xml", Config.PercorsoFilesDB & "MIEI LIBRI DefinizioneCampi.xml")
            Assert.Equal(200, Struttura.Load("MIEI_LIBRI").First.DefinizioneCampo.CaratteriMax)
        End Using
    End Sub

    ''' <summary>
    ''' The waiting form's ticks through five steps, with last run's timings 1, 2 and 3.
    ''' </summary>
    <Fact>
    Public Sub Attesa_TempiPrecedentiPiuCortiDeiPassi()
        Using Amb As New Ambiente, Attesa As New Waiting With {.ConfigurazioniSoftware = Amb.Avvia()}
            Attesa.LastExecutionProgress.AddRange({1, 2, 3})
            Attesa.OperationsInProgress.AddRange({"Uno", "Due", "Tre", "Quattro", "Cinque"})
            Const Privati As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic
            ' Started as WaitingStart starts it, without showing the form.
            GetType(Waiting).GetField("StartingTime", Privati).SetValue(Attesa, Now)
            Dim Tick As Reflection.MethodInfo = GetType(Waiting).GetMethod("WaitingTimer_Tick", Privati)
            For Passo As Integer = 1 To 4
                Attesa.NextStep()
                Tick.Invoke(Attesa, {Attesa, EventArgs.Empty})
            Next
            Assert.Equal(4, Attesa.ActiveExecutionProgress.Count)
        End Using
    End Sub

    ''' <summary>
    ''' The same waiting form shown twice, each time for one operation: the second run's timings
    ''' start afresh, and it closes once its operation is done.
    ''' </summary>
    <Fact>
    Public Sub Attesa_MostrataDueVolte()
        Using Amb As New Ambiente, Attesa As New Waiting With {.ConfigurazioniSoftware = Amb.Avvia()}
            Attesa.OperationsInProgress.Add("Invio")
            For Volta As Integer = 1 To 2
                Assert.True(Mostra(Attesa, 1))
                Assert.Equal(1, Attesa.LastExecutionProgress.Count)
            Next
        End Using
    End Sub

    ''' <summary>
    ''' The waiting form for two operations after a run whose two took under a second each.
    ''' </summary>
    <Fact>
    Public Sub Attesa_TempiPrecedentiAZero()
        Using Amb As New Ambiente, Attesa As New Waiting With {.ConfigurazioniSoftware = Amb.Avvia()}
            Attesa.LastExecutionProgress.AddRange({0, 0})
            Attesa.OperationsInProgress.AddRange({"Uno", "Due"})
            Assert.True(Mostra(Attesa, 2))
        End Using
    End Sub

    ''' <summary>
    ''' Shows the waiting form as Utilita does, with Passi operations ending 1.2 s apart; True when
    ''' it closed by itself after the last (a run that does not end is closed after 10 s).
    ''' </summary>
    Private Shared Function Mostra(Attesa As Waiting, Passi As Integer) As Boolean
        Using Passo As New Timer With {.Interval = 1200}, Limite As New Timer With {.Interval = 10000}
            AddHandler Passo.Tick, Sub()
                                       Attesa.NextStep()
                                       Passi -= 1
                                       If Passi = 0 Then Passo.Stop()
                                   End Sub
            AddHandler Limite.Tick, Sub()
                                        Limite.Stop()
                                        Attesa.Close()
                                    End Sub
            Passo.Start()
            Limite.Start()
            Attesa.WaitingStart()
            Return Passi = 0 AndAlso Limite.Enabled
        End Using
    End Function

    ''' <summary>
    ''' A form whose panel holds a SuperTabControlPanel with a label, laid out as forms are.
    ''' </summary>
    <Fact>
    Public Sub Form_PannelloConSuperTabControlPanel()
        Using Amb As New Ambiente, Finestra As New MyForm With {.Size = New Size(800, 600)}
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Pannello As New MyPanel With {.PosizioneRiga = 1}
            Dim Scheda As New DevComponents.DotNetBar.SuperTabControlPanel
            Dim Etichetta As New MyLabel(1) With {.IndiceDescrizione = 46, .PosizioneRiga = 1, .PosizioneColonna = 1}
            Scheda.Controls.Add(Etichetta)
            Pannello.Controls.Add(Scheda)
            Finestra.Controls.Add(Pannello)
            Config.ConfigurazioneStandardOggetti(Finestra)
            Assert.Equal(Config.DescrizioniInLingua(46), Etichetta.Text)
        End Using
    End Sub

    ''' <summary>
    ''' A field on a page of a tab control inside a panel: filled from the row, edited, saved back.
    ''' </summary>
    <Fact>
    Public Sub Form_SchedeNelPannelloRiempiteESalvate()
        Using Amb As New Ambiente, Finestra As New MyForm
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Tabella As New DataTable
            Tabella.Columns.Add("C1", GetType(String))
            Dim Riga As DataRow = Tabella.Rows.Add("Libro 1")
            Dim Pannello As New MyPanel, Schede As New MyTabControl, Titolo As New MyTextBox With {.DataField = "C1"}
            Schede.AddTab("Dati").Controls.Add(Titolo)
            Pannello.Controls.Add(Schede)
            Finestra.Controls.Add(Pannello)

            Config.RiempiForm(Finestra, Riga)
            Assert.Equal("Libro 1", Titolo.Text)
            Titolo.Text = "Libro cambiato"
            Assert.True(Config.SalvataggioDati(Finestra, Riga))
            Assert.Equal("Libro cambiato", Riga("C1"))
        End Using
    End Sub

End Class
