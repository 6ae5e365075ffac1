Imports System.Reflection
Imports Configurazioni
Imports Xunit

''' <summary>
''' The base controls as the windows use them: the item form's check box and loans grid, a grid's
''' number and file columns, the windows' toolbars.
''' </summary>
Public Class ControlliTests

    Private Const Tutti As BindingFlags = BindingFlags.Instance Or BindingFlags.Public Or BindingFlags.NonPublic

    ''' <summary>
    ''' A click on Letto of an item read keeps True as the value before the change.
    ''' </summary>
    <Fact>
    Public Sub Scheda_SpuntaCliccata_TieneIlValorePrecedente()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 2)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Finestra.Scheda.Apri(2)
                Dim Letto As MyCheckBox = Finestra.Scheda.Controls.OfType(Of MyCheckBox).Single(Function(c) c.DataField = "C7")
                GetType(Control).GetMethod("OnClick", Tutti).Invoke(Letto, {EventArgs.Empty})
                Assert.False(Letto.Checked)
                Assert.Equal("True", MyObjDefinition.objActiveControl.OldValue)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A loan's name as long as its column allows takes Backspace and a letter typed over a
    ''' selection, and no further letter.
    ''' </summary>
    <Fact>
    Public Sub Prestiti_NomeAlMassimo_AccettaBackspace()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 1)
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Finestra.Scheda.Apri(1)
                Dim Griglia As MyDataGrid = Finestra.Scheda.Controls.OfType(Of MyDataGrid).Single
                CType(Griglia.DataSource, DataView).Table.Rows.Add("Mario")
                DirectCast(Griglia.Columns(0), MyDataGridTextColumn).MaxLength = 5
                Griglia.CreateControl()
                Griglia.CurrentCell = Griglia.Rows(0).Cells(0)
                Griglia.BeginEdit(True)
                DirectCast(Griglia.EditingControl, TextBox).Select(5, 0)
                Assert.True(Premi(Griglia.EditingControl, Keys.Back, ControlChars.Back))
                Assert.False(Premi(Griglia.EditingControl, Keys.A, "a"c))
                DirectCast(Griglia.EditingControl, TextBox).SelectAll()
                Assert.True(Premi(Griglia.EditingControl, Keys.A, "a"c))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Minus in a number column that takes negatives turns 12 into -12, with no second minus, and
    ''' a lone decimal separator into 0.
    ''' </summary>
    <Fact>
    Public Sub Griglia_MenoSuUnNumero_LoFaNegativo()
        Using Amb As New Ambiente
            Amb.Avvia()
            Using Finestra As New Form
                Dim Griglia As New MyDataGrid
                Dim Numero As New MyDataGridNumericColumn With {.DataField = "N"}
                Numero.Definisci_Limiti(100, -100, 2)
                Griglia.Columns.Add(Numero)
                Dim Tabella As New DataTable
                Tabella.Columns.Add("N", GetType(Double))
                Tabella.Rows.Add(12)
                Griglia.SetDataBinding(New DataView(Tabella), String.Empty, True)
                Finestra.Controls.Add(Griglia)
                Finestra.Show()
                Griglia.CurrentCell = Griglia.Rows(0).Cells(0)
                Griglia.BeginEdit(True)
                Assert.False(Premi(Griglia.EditingControl, Keys.OemMinus, "-"c))
                Assert.Equal("-12", Griglia.EditingControl.Text)
                Griglia.EditingControl.Text = ","
                Premi(Griglia.EditingControl, Keys.OemMinus, "-"c)
                Assert.Equal("0", Griglia.EditingControl.Text)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' A click on the file column of the new row, before any file was picked, opens the file
    ''' dialog at the root of the files' folder.
    ''' </summary>
    <Fact>
    Public Sub GrigliaNuova_FileDellaRigaNuova_ApreLaScelta()
        Using Amb As New Ambiente
            Amb.Avvia()
            Using Finestra As New Form
                Dim Griglia As New MyDataGrid_New
                Dim NomeFile As New MyDataGridTextColumn_New With {.FieldName = "File"}
                Griglia.Columns.Add(NomeFile)
                Griglia.Columns.Add(New MyDataGridFileSearchColumn_New With {.FieldName = "Cerca", .MyColFile = NomeFile, .FilesPath = Amb.Cartella})
                Finestra.Controls.Add(Griglia)
                Finestra.Show()
                Dim Cartella As String = Nothing
                Using Chiusore As New Timer With {.Interval = 200}
                    AddHandler Chiusore.Tick, Sub()
                                                  For Each Dialogo As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.Name = "DialogForm").ToList
                                                      Cartella = DirectCast(Campo(Dialogo, "owner"), FileDialog).InitialDirectory
                                                      Dialogo.Close()
                                                  Next
                                              End Sub
                    Chiusore.Start()
                    Dim Interna As DataGridView = Campo(Griglia, "Grid")
                    GetType(DataGridView).GetMethod("OnCellClick", Tutti).Invoke(Interna, {New DataGridViewCellEventArgs(1, Interna.NewRowIndex)})
                End Using
                Assert.Equal(IO.Path.GetPathRoot(Amb.Cartella), Cartella)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' The clock of a window's toolbar stops when the window is closed, as the main window's menu
    ''' closes Utilita.
    ''' </summary>
    <Fact>
    Public Sub Barre_FinestraChiusa_OrologioFermo()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Barra As MyBubbleBar
            Using Finestra As New Utilita.Utilita With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Barra = Campo(Of MyBubbleBar)(Finestra, "tlbStandard")
                Assert.True(Campo(Of Timer)(Barra, "Timer1").Enabled)
            End Using
            Assert.False(Campo(Of Timer)(Barra, "Timer1").Enabled)
            Dim Vecchia As New MyToolBar
            Using Finestra As New Form
                Finestra.Controls.Add(Vecchia)
            End Using
            Assert.False(Campo(Of Timer)(Vecchia, "Timer1").Enabled)
        End Using
    End Sub

    ''' <summary>
    ''' A key pressed in a grid's cell editor; True when its character reaches the text.
    ''' </summary>
    Private Shared Function Premi(Editor As Control, Tasto As Keys, Carattere As Char) As Boolean
        GetType(Control).GetMethod("OnKeyDown", Tutti).Invoke(Editor, {New KeyEventArgs(Tasto)})
        Dim Premuto As New KeyPressEventArgs(Carattere)
        GetType(Control).GetMethod("OnKeyPress", Tutti).Invoke(Editor, {Premuto})
        Return Not Premuto.Handled
    End Function

End Class
