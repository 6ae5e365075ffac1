Imports System.Reflection
Imports Configurazioni
Imports Xunit

Public Class ImportTests

    <Fact>
    Public Sub Import_AggiungeLeSchedeDellAltroArchivioConTabelleEFoto()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' The main LIBRI archive gets 45 records, so imported records are numbered after them.
            Amb.AggiungiSchede(Config, 45)
            Dim Principale As String = IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI")

            ' Another installation's Dati\LIBRI: records 1 to 10, the 3rd with two detail tables,
            ' its photo list and its photo.
            Dim Secondario As String = IO.Path.Combine(Amb.Cartella, "Altra", "Dati", "LIBRI")
            IO.Directory.CreateDirectory(IO.Path.Combine(Secondario, "Tabelle"))
            IO.Directory.CreateDirectory(IO.Path.Combine(Secondario, "Foto"))
            ' The secondary archive's definition file sits next to its folder and is a copy of the
            ' main one, so both share the same fields.
            IO.File.Copy(Principale & ".xml", Secondario & ".xml")
            ' GeneraStrutturaTabella gives the empty record table. Rows.Add fills its first two
            ' columns (code and C1), and Rows.Find works on the code because the table has a
            ' primary key.
            Dim Schede As DataTable = New Archivi With {.ConfigurazioniSoftware = Config}.GeneraStrutturaTabella("LIBRI")
            For Codice As Integer = 1 To 10
                Schede.Rows.Add(Codice, "Altro " & Codice)
            Next
            Schede.Rows.Find(3)("Foto") = "altro3.jpg"
            Using ds As New DataSet
                ds.Tables.Add(Schede)
                ' WriteSchema keeps column types and the key, so the table reads back as a typed
                ' table.
                ds.WriteXml(IO.Path.Combine(Secondario, "A0000000001.xml"), XmlWriteMode.WriteSchema)
            End Using
            ' Detail and photo-list files are named after the record code (C3, 3). After the
            ' import they should be renamed to the new code.
            For Each Nome As String In {"Tabelle/T08_C3.xml", "Tabelle/T09_C3.xml", "Foto/3.xml"}
                IO.File.WriteAllText(IO.Path.Combine(Secondario, Nome), "<Tabella />")
            Next
            SalvaFoto(IO.Path.Combine(Secondario, "Foto", "altro3.jpg"))

            ' The timer answers the folder dialogs that the archive buttons open. The Using block
            ' disposes both the timer and the form.
            Using Dialoghi As Timer = RispondiOKAiDialoghi(), Finestra As New UnioneArchivi.Import With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' This checks the layout: the import button must sit below the keys panel.
                Assert.True(Campo(Of Control)(Finestra, "btnImport").Top > Campo(Of Control)(Finestra, "panelChiavi").Bottom)

                ' The folders as the dialog gives them back here: "/" between the names.
                Campo(Of Control)(Finestra, "txtArchivioPrincipale").Text = Principale
                Esegui(Finestra, "btnArchivioPrincipale_Click")
                Campo(Of Control)(Finestra, "txtArchivioSecondario").Text = Secondario
                Esegui(Finestra, "btnArchivioSecondario_Click")
                Dim Campi As TreeView = Campo(Of TreeView)(Finestra, "tvwCampi")
                ' Nodes("C1") finds the node by its Name; adding it makes field C1 the matching
                ' key.
                Campi.SelectedNode = Campi.Nodes("C1")
                Esegui(Finestra, "btnChiaveAggiungi_Click")
                Assert.Equal("C1", Campo(Of TreeView)(Finestra, "tvwChiavi").Nodes(0).Name)
                Esegui(Finestra, "btnImport_Click")
            End Using

            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            ' The secondary titles ("Altro n") match none of the main ones on C1, so all ten are
            ' added: 45 + 10 = 55.
            Assert.Equal(55, Riletto.dtGestioneGlobale.Rows.Count)
            ' The 55 records are split so that the second block holds 5 of them.
            Assert.Equal(5, Riletto.Gestione_List(2).Rows.Count)
            ' The secondary's record 3 becomes code 48, that is 45 + 3.
            Assert.Equal("Altro 3", Riletto.dtGestioneGlobale.Rows.Find(48)("C1"))
            Assert.Equal("altro3.jpg", Riletto.dtGestioneGlobale.Rows.Find(48)("Foto"))
            ' The detail tables and photo list are renamed from code 3 to 48, and the photo itself
            ' is copied into the main Foto folder.
            For Each Nome As String In {"Tabelle/T08_C48.xml", "Tabelle/T09_C48.xml", "Foto/48.xml", "Foto/altro3.jpg"}
                Assert.True(IO.File.Exists(IO.Path.Combine(Principale, Nome)), Nome)
            Next
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                ' The main window's search view must see every record, including the imported
                ' ones.
                Assert.Equal(55, Finestra.Ricerca.dvRicerca.Count)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Import: a secondary archive chosen against one main archive is to be chosen again when
    ''' another main archive is chosen, and Importa meanwhile writes nothing.
    ''' </summary>
    <Fact>
    Public Sub Import_AltroPrincipaleRichiedeDiNuovoIlSecondario()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Dim Secondario As String = AltroArchivio(Config, IO.Path.Combine(Amb.Cartella, "Altra"))
            ' The third archive's field 2 has no Tipo and its records have no C2 column.
            Dim SenzaAutore As String = AltroArchivio(Config, IO.Path.Combine(Amb.Cartella, "Terza"), 2)

            Using Dialoghi As Timer = RispondiOKAiDialoghi(), Finestra As New UnioneArchivi.Import With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Scegli(Finestra, "Principale", IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI"))
                Scegli(Finestra, "Secondario", Secondario)
                ' When the folder is chosen, the form stores it with a trailing backslash.
                Assert.Equal(Secondario & "\", Campo(Of Control)(Finestra, "txtArchivioSecondario").Text)
                Scegli(Finestra, "Principale", SenzaAutore)
                ' Choosing a different main archive clears the secondary one already chosen.
                Assert.Empty(Campo(Of Control)(Finestra, "txtArchivioSecondario").Text)
                ' Import is run with no secondary chosen; the check below confirms it wrote
                ' nothing.
                Esegui(Finestra, "btnImport_Click")
            End Using
            Using Letto As New DataSet
                Letto.ReadXml(IO.Path.Combine(SenzaAutore, "A0000000001.xml"))
                ' The archive chosen as main still holds only its own two records.
                Assert.Equal(2, Letto.Tables(0).Rows.Count)
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' Import: a secondary archive that lacks a field of the main archive is refused when chosen,
    ''' and Importa then leaves the main archive as it was.
    ''' </summary>
    <Fact>
    Public Sub Import_SecondarioSenzaUnCampoDelPrincipaleRifiutato()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Dim Principale As String = IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI")

            Using Dialoghi As Timer = RispondiOKAiDialoghi(), Finestra As New UnioneArchivi.Import With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Scegli(Finestra, "Principale", Principale)
                ' This secondary lacks C2, which the main archive has.
                Scegli(Finestra, "Secondario", AltroArchivio(Config, IO.Path.Combine(Amb.Cartella, "Altra"), 2))
                ' Exactly one message is shown when the secondary is refused, and it carries the
                ' form's localised text.
                Assert.Contains(Config.DescrizioniInLingua(174), Assert.Single(Amb.Messaggi))
                Assert.Empty(Campo(Of Control)(Finestra, "txtArchivioSecondario").Text)
                Esegui(Finestra, "btnImport_Click")
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            Assert.Equal(3, Riletto.dtGestioneGlobale.Rows.Count)
            ' The schema file is not created, so the import never started.
            Assert.False(IO.File.Exists(IO.Path.Combine(Principale, "SchemaImport.xsd")))
        End Using
    End Sub

    <Fact>
    Public Sub ImportFoto_CopiaLeFotoESegnaLeSchedeCheLeNominano()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Dim Destinazione As String = IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI", "Foto")
            Dim Cartella As String = IO.Path.Combine(Amb.Cartella, "FotoNuove")
            IO.Directory.CreateDirectory(Cartella)
            ' "Libro 1.jpg" and "Libro 3.jpg" match the titles of records 1 and 3; "Altro.jpg"
            ' matches none.
            For Each Nome As String In {"Libro 1.jpg", "Libro 3.jpg", "Altro.jpg"}
                SalvaFoto(IO.Path.Combine(Cartella, Nome))
            Next

            Using Finestra As New UnioneArchivi.ImportFoto With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' Selecting value 1 makes field C1 the one whose value is compared with the photo
                ' file names.
                Campo(Of MyComboBox)(Finestra, "cmbCampoNome").SelectedValue = 1
                Campo(Of Control)(Finestra, "txtFotoPath").Text = Cartella
                Esegui(Finestra, "btnImport_Click")
            End Using

            ' Only the two photos that name a record are copied into the archive's Foto folder.
            Assert.Equal({"Libro 1.jpg", "Libro 3.jpg"}, IO.Directory.GetFiles(Destinazione, "*.jpg").Select(Function(f) IO.Path.GetFileName(f)).OrderBy(Function(f) f))
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Schede As DataTable = Finestra.GestioneArchivi.dtGestioneGlobale
                Assert.Equal("Libro 1.jpg", Schede.Rows.Find(1)("Foto"))
                ' Record 2 has no matching photo, so its Foto field stays DBNull.
                Assert.Equal(DBNull.Value, Schede.Rows.Find(2)("Foto"))
                Assert.Equal("Libro 3.jpg", Schede.Rows.Find(3)("Foto"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportFoto_OffreFotoSeLoHaIlCatalogoScelto()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' ALBUM, with photos, comes after LIBRI in Cataloghi.xml but first in the list.
            For Each Nome As String In {".xml", " DefinizioneCampi.xml"}
                ' ALBUM gets copies of LIBRI's definition and field files, so it has the same
                ' fields.
                IO.File.Copy(Config.PercorsoFilesDB & "LIBRI" & Nome, Config.PercorsoFilesDB & "ALBUM" & Nome)
            Next
            Dim GestioneCataloghi As New Cataloghi With {.ConfigurazioniSoftware = Config}
            ' Saving the catalogue with HasFoto = True is what sets ALBUM apart from LIBRI here.
            GestioneCataloghi.Save(New CatalogoClass With {.Codice = "ALBUM", .Descrizione = "Album", .HasFoto = True})

            Using Finestra As New UnioneArchivi.ImportFoto With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Dim Archivio As MyComboBox = Campo(Of MyComboBox)(Finestra, "cmbArchivioPrincipale")
                Dim CampoNome As MyComboBox = Campo(Of MyComboBox)(Finestra, "cmbCampoNome")
                Assert.Equal("ALBUM", Archivio.SelectedValue)
                ' While the selected catalogue has photos, the field list includes an entry with
                ' Codice -1.
                Assert.Contains(-1, CType(CampoNome.DataSource, List(Of CampoClass)).Select(Function(c) c.Codice))
                Archivio.SelectedValue = "LIBRI"
                ' After switching to LIBRI, which has no photos, the field list no longer has that
                ' entry.
                Assert.DoesNotContain(-1, CType(CampoNome.DataSource, List(Of CampoClass)).Select(Function(c) c.Codice))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportFromXML_MappaturaSalvataAggiungeESovrascrive()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Dim Cartella As String = IO.Path.Combine(Amb.Cartella, "Xml")
            IO.Directory.CreateDirectory(Cartella)
            ' "Libro 2" already exists among the three records; "Nuovo A" and "Nuovo B" don't. The
            ' prices are 7, 12 and 15.
            Dim Righe = {("Libro 2", "Autore X", 7), ("Nuovo A", "Autore A", 12), ("Nuovo B", "Autore B", 15)}
            ' The XML literal writes one Libro element per tuple, with Titolo, Autore and Prezzo
            ' children.
            Call <Libri><%= From R In Righe Select <Libro><Titolo><%= R.Item1 %></Titolo><Autore><%= R.Item2 %></Autore><Prezzo><%= R.Item3 %></Prezzo></Libro> %></Libri>.Save(IO.Path.Combine(Cartella, "libri.xml"))

            ' The mapping and the key, saved for LIBRI.
            Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' The trailing backslash matches the way the form stores a chosen folder.
                Campo(Of Control)(Finestra, "txtArchivioSecondario").Text = Cartella & "\"
                ' GenerateTreeXml reads the folder's XML and fills tvwCampiXML; each node's Tag is
                ' a path such as "Libro§Titolo".
                Esegui(Finestra, "GenerateTreeXml")
                ' Catalogue fields 1, 2 and 5 are mapped to title, author and price.
                Mappa(Finestra, 1, "Libro§Titolo")
                Mappa(Finestra, 2, "Libro§Autore")
                Mappa(Finestra, 5, "Libro§Prezzo")
                Dim Campi As TreeView = Campo(Of TreeView)(Finestra, "tvwCampi")
                ' The software field whose Tag is "1" (the title) becomes the key, so a record
                ' that already exists is matched by title.
                Campi.SelectedNode = Campi.Nodes.Cast(Of TreeNode).First(Function(n) n.Tag.ToString = "1")
                Esegui(Finestra, "btnChiaveAggiungi_Click")
                ' The mapping and key are saved to "LIBRI Import.xml" in PercorsoFilesDB, the file
                ' the next window reloads.
                Esegui(Finestra, "btnImportSave_Click")
            End Using

            ' Reloaded, in add mode: "Libro 2" is already there.
            Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' The reopened window restores all three mappings and the one key.
                Assert.Equal(3, Campo(Of TreeView)(Finestra, "tvwCampiMappatura").Nodes.Count)
                Assert.Equal(1, Campo(Of TreeView)(Finestra, "tvwChiavi").Nodes.Count)
                ' This runs in add mode, the default: "Libro 2" matches on its title and is
                ' skipped, and the two new titles become codes 4 and 5.
                Esegui(Finestra, "btnImport_Click")
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            Assert.Equal({"Libro 1", "Libro 2", "Libro 3", "Nuovo A", "Nuovo B"}, Riletto.dtGestioneGlobale.Rows.Cast(Of DataRow).Select(Function(r) r("C1").ToString))
            ' In add mode the existing "Libro 2" keeps its own author.
            Assert.Equal("Autore 2", Riletto.dtGestioneGlobale.Rows.Find(2)("C2"))
            ' The price is stored as a number, so C5 holds 12.0 for "Nuovo A".
            Assert.Equal(12.0, Riletto.dtGestioneGlobale.Rows.Find(4)("C5"))

            ' Overwrite mode: the three records keep their codes and take the file's values. The
            ' keys panel holds the field list, both key buttons and both options.
            Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                ' A positive height shows the field list is laid out and not collapsed inside the
                ' panel.
                Assert.True(Campo(Of Control)(Finestra, "tvwCampi").Height > 0)
                For Each Nome As String In {"tvwCampi", "btnChiaveAggiungi", "btnChiaveRimuovi", "optAggiungi", "optSovrascrivi"}
                    Assert.True(Campo(Of Control)(Finestra, "panelChiavi").ClientRectangle.Contains(Campo(Of Control)(Finestra, Nome).Bounds), Nome)
                Next
                ' In overwrite mode all three titles now match existing records (2, 4 and 5), so
                ' they take the file's values and no record is added.
                Campo(Of RadioButton)(Finestra, "optSovrascrivi").Checked = True
                Esegui(Finestra, "btnImport_Click")
            End Using
            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Schede As DataTable = Finestra.GestioneArchivi.dtGestioneGlobale
                ' The count stays at 5, confirming that nothing was appended.
                Assert.Equal(5, Finestra.Ricerca.dvRicerca.Count)
                Assert.Equal("Autore X", Schede.Rows.Find(2)("C2"))
                Assert.Equal(7.0, Schede.Rows.Find(2)("C5"))
                Assert.Equal("Nuovo B", Schede.Rows.Find(5)("C1"))
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ImportFromXML_OnixConPiuProdottiDiUnBlocco()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' With 20 existing records, the 55 products become codes 21 to 75.
            Amb.AggiungiSchede(Config, 20)
            Dim Cartella As String = IO.Path.Combine(Amb.Cartella, "Onix")
            IO.Directory.CreateDirectory(Cartella)
            Call <ONIXMessage>
                     <Header><FromCompany>Editore</FromCompany><SentDate>20240101</SentDate></Header>
                     <%= From N In Enumerable.Range(1, 55) Select
                         <Product>
                             <RecordReference><%= "R" & N %></RecordReference>
                             <Title><TitleType>01</TitleType><TitleText><%= "Onix " & N %></TitleText></Title>
                             <Contributor><ContributorRole>B06</ContributorRole><PersonName><%= "Traduttore " & N %></PersonName></Contributor>
                             <Contributor><ContributorRole>A01</ContributorRole><PersonName><%= "Scrittore " & N %></PersonName></Contributor>
                             <%= If(N < 55, <Subject><SubjectCode><%= "Genere " & N %></SubjectCode></Subject>, Nothing) %>
                             <SupplyDetail><Price><PriceAmount><%= N %></PriceAmount></Price></SupplyDetail>
                         </Product> %>
                 </ONIXMessage>.Save(IO.Path.Combine(Cartella, "onix.xml"))

            Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Campo(Of Control)(Finestra, "txtArchivioSecondario").Text = Cartella & "\"
                Esegui(Finestra, "GenerateTreeXml")
                Mappa(Finestra, 1, "Title§TitleText")
                ' The part after "#" picks the contributor with role A01, so C2 gets the
                ' "Scrittore" name and not the "Traduttore" one.
                Mappa(Finestra, 2, "Contributor§PersonName#contributorrole = 'A01'")
                Mappa(Finestra, 4, "Subject§SubjectCode")
                Mappa(Finestra, 5, "Price§PriceAmount")
                Esegui(Finestra, "btnImport_Click")
            End Using

            Using Finestra As Avvio.FormPrincipale = Amb.FinestraConCatalogo(Config)
                Dim Schede As DataTable = Finestra.GestioneArchivi.dtGestioneGlobale
                ' 20 + 55 = 75: every product is added.
                Assert.Equal(75, Finestra.Ricerca.dvRicerca.Count)
                Assert.Equal("Onix 1", Schede.Rows.Find(21)("C1"))
                Assert.Equal("Onix 55", Schede.Rows.Find(75)("C1"))
                Assert.Equal("Scrittore 55", Schede.Rows.Find(75)("C2"))
                ' Product 54 becomes code 74 and keeps its genre.
                Assert.Equal("Genere 54", Schede.Rows.Find(74)("C4"))
                ' Product 55 had no Subject, so its C4 is DBNull.
                Assert.Equal(DBNull.Value, Schede.Rows.Find(75)("C4"))
                Assert.Equal(55.0, Schede.Rows.Find(75)("C5"))
            End Using
        End Using
    End Sub

    ''' <summary>
    ''' ImportFromXML: a key added and removed again leaves a blank entry in the keys list, which
    ''' cannot be moved; the mapping is saved without keys and Importa adds every row.
    ''' </summary>
    <Fact>
    Public Sub ImportFromXML_ChiaveAggiuntaERimossa()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            Amb.AggiungiSchede(Config, 3)
            Dim Cartella As String = IO.Path.Combine(Amb.Cartella, "Xml")
            IO.Directory.CreateDirectory(Cartella)
            ' "Libro 2" duplicates an existing title; with no key left it is added anyway.
            Call <Libri><Libro><Titolo>Libro 2</Titolo></Libro><Libro><Titolo>Nuovo A</Titolo></Libro></Libri>.Save(IO.Path.Combine(Cartella, "libri.xml"))

            Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
                Finestra.Show()
                Campo(Of Control)(Finestra, "txtArchivioSecondario").Text = Cartella & "\"
                Esegui(Finestra, "GenerateTreeXml")
                Mappa(Finestra, 1, "Libro§Titolo")
                Dim Campi As TreeView = Campo(Of TreeView)(Finestra, "tvwCampi")
                Dim Chiavi As TreeView = Campo(Of TreeView)(Finestra, "tvwChiavi")
                Campi.SelectedNode = Campi.Nodes.Cast(Of TreeNode).First(Function(n) n.Tag.ToString = "1")
                Esegui(Finestra, "btnChiaveAggiungi_Click")
                ' The key is removed twice; the second pass runs against the entry the first one
                ' left in the list.
                For Volta As Integer = 1 To 2
                    Chiavi.SelectedNode = Chiavi.Nodes(0)
                    Esegui(Finestra, "btnChiaveRimuovi_Click")
                Next
                ' Exactly one node is left, and its text is empty.
                Assert.Equal(String.Empty, Assert.Single(Chiavi.Nodes.Cast(Of TreeNode)).Text)
                Esegui(Finestra, "btnImportSave_Click")
                Esegui(Finestra, "btnImport_Click")
            End Using
            Using Mappatura As New DataSet
                Mappatura.ReadXml(Config.PercorsoFilesDB & "LIBRI Import.xml")
                ' The saved mapping's Keys table has no rows.
                Assert.Empty(Mappatura.Tables("Keys").Rows)
            End Using
            Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
            Riletto.GeneraArchivioCompleto("LIBRI")
            ' With no key, both file rows are added: 3 + 2 = 5.
            Assert.Equal(5, Riletto.dtGestioneGlobale.Rows.Count)
        End Using
    End Sub

    <Fact>
    Public Sub RiallineaIndici_RinumeraDaUnoETieneLUltimoBlocco()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' Sixty records give a full first block and a second block with the remaining ten.
            Amb.AggiungiSchede(Config, 60)
            Dim Archivio As New Archivi With {.ConfigurazioniSoftware = Config}
            Archivio.GeneraArchivioCompleto("LIBRI")
            For Codice As Integer = 1 To 5
                ' Codes 1 to 5 are removed from the first block and saved, leaving a gap at the
                ' start.
                Archivio.Gestione_List(1).Rows.Find(Codice).Delete()
            Next
            ' SaveTable writes the first block back, so the deletions are on disk before the
            ' renumbering.
            Archivio.SaveTable("LIBRI", Archivio.Gestione_List(1))
            ' Libro 6's loans and photo list, and a leftover loans file of the removed Libro 1.
            Dim Percorso As String = IO.Path.Combine(Amb.Cartella, "Dati", "LIBRI")
            ' Each file's content is its own name, so after renumbering its content shows where it
            ' came from.
            For Each Nome As String In {"Tabelle/T08_C6.xml", "Foto/6.xml", "Tabelle/T08_C1.xml"}
                IO.File.WriteAllText(IO.Path.Combine(Percorso, Nome), Nome)
            Next

            Dim Riletto As Archivi = Rinumera(Config)
            Assert.Equal(55, Riletto.dtGestioneGlobale.Rows.Count)
            ' Renumbering from one shifts every record down by five: "Libro 6" becomes 1 and
            ' "Libro 60" becomes 55.
            Assert.Equal("Libro 6", Riletto.dtGestioneGlobale.Rows.Find(1)("C1"))
            Assert.Equal("Libro 60", Riletto.dtGestioneGlobale.Rows.Find(55)("C1"))
            ' Libro 6's loans file replaced the leftover T08_C1 of the removed Libro 1.
            Assert.Equal("Tabelle/T08_C6.xml", IO.File.ReadAllText(IO.Path.Combine(Percorso, "Tabelle/T08_C1.xml")))
            Assert.Equal("Foto/6.xml", IO.File.ReadAllText(IO.Path.Combine(Percorso, "Foto/1.xml")))
            ' The file under the old code is gone, so it was moved and not copied.
            Assert.False(IO.File.Exists(IO.Path.Combine(Percorso, "Tabelle/T08_C6.xml")))
        End Using
    End Sub

    <Fact>
    Public Sub RiallineaIndici_ArchivioDiBlocchiPieni()
        Using Amb As New Ambiente
            Dim Config As ConfigurazioniSoftware = Amb.Avvia()
            ' Exactly 50 records fill the blocks with nothing over; renumbering must lose none of
            ' them.
            Amb.AggiungiSchede(Config, 50)

            Dim Riletto As Archivi = Rinumera(Config)
            Assert.Equal(50, Riletto.dtGestioneGlobale.Rows.Count)
        End Using
    End Sub

    ''' <summary>
    ''' Another installation's Dati\LIBRI under Cartella, with its Tabelle and Foto folders: the
    ''' definition, where field Manca (if given) has no Tipo, and two records without its column.
    ''' </summary>
    Private Shared Function AltroArchivio(Config As ConfigurazioniSoftware, Cartella As String, Optional Manca As Integer = 0) As String
        ' The archive lives in Dati/LIBRI under Cartella, and its definition file goes next to
        ' that folder.
        Dim Archivio As String = IO.Path.Combine(Cartella, "Dati", "LIBRI")
        IO.Directory.CreateDirectory(IO.Path.Combine(Archivio, "Tabelle"))
        IO.Directory.CreateDirectory(IO.Path.Combine(Archivio, "Foto"))
        Using Definizione As New DataSet
            Definizione.ReadXml(Config.PercorsoFilesDB & "LIBRI.xml")
            ' The definition row whose Codice equals Manca gets an empty Tipo.
            For Each Riga As DataRow In Definizione.Tables(0).Select("Codice = " & Manca)
                Riga("Tipo") = String.Empty
            Next
            Definizione.WriteXml(Archivio & ".xml", XmlWriteMode.WriteSchema)
        End Using
        Dim Schede As DataTable = New Archivi With {.ConfigurazioniSoftware = Config}.GeneraStrutturaTabella("LIBRI")
        ' The C column for that field is dropped, so the records lack the column the main archive
        ' has.
        If Manca > 0 Then Schede.Columns.Remove("C" & Manca)
        Schede.Rows.Add(1, "Altro 1")
        Schede.Rows.Add(2, "Altro 2")
        Using ds As New DataSet
            ds.Tables.Add(Schede)
            ' The records are written as A0000000001.xml, the same file the main archive uses for
            ' them.
            ds.WriteXml(IO.Path.Combine(Archivio, "A0000000001.xml"), XmlWriteMode.WriteSchema)
        End Using
        Return Archivio
    End Function

    ''' <summary>
    ''' Chooses Import's main or secondary archive folder, as its button and the dialog do.
    ''' </summary>
    Private Shared Sub Scegli(Finestra As Form, Quale As String, Cartella As String)
        ' The text box is filled first, so the dialog the handler opens starts at this folder and
        ' is closed with OK by the timer.
        Campo(Of Control)(Finestra, "txtArchivio" & Quale).Text = Cartella
        Esegui(Finestra, "btnArchivio" & Quale & "_Click")
    End Sub

    ''' <summary>
    ''' Runs ImportFromXML's renumbering on LIBRI and reads the archive back.
    ''' </summary>
    Private Shared Function Rinumera(Config As ConfigurazioniSoftware) As Archivi
        Using Finestra As New UnioneArchivi.ImportFromXML With {.ConfigurazioniSoftware = Config}
            Finestra.Show()
            Esegui(Finestra, "btnRiallineaIndici_Click")
        End Using
        Dim Riletto As New Archivi With {.ConfigurazioniSoftware = Config}
        Riletto.GeneraArchivioCompleto("LIBRI")
        Return Riletto
    End Function

    ''' <summary>
    ''' These flags reach the form's non-public instance methods, so handlers can be called without
    ''' their controls being clicked.
    ''' </summary>
    Private Const Privati As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Instance

    ''' <summary>
    ''' Runs a private method of the form: a handler gets no sender and the given arguments.
    ''' </summary>
    Private Shared Sub Esegui(Finestra As Form, Metodo As String, Optional Argomenti As EventArgs = Nothing)
        Dim Info As MethodInfo = Finestra.GetType.GetMethod(Metodo, Privati)
        Try
            ' A method with no parameters, such as GenerateTreeXml, gets no arguments; an event
            ' handler gets sender Nothing and the given arguments, or EventArgs.Empty.
            Info.Invoke(Finestra, If(Info.GetParameters.Length = 0, Nothing, {Nothing, If(Argomenti, EventArgs.Empty)}))
        Catch ex As TargetInvocationException
            ' The inner exception is rethrown with its original stack, so a failure reports the
            ' handler's own error and not TargetInvocationException.
            Runtime.ExceptionServices.ExceptionDispatchInfo.Capture(ex.InnerException).Throw()
        End Try
    End Sub

    ''' <summary>
    ''' Pairs a catalogue field with an XML field as clicking both and Aggiungi does.
    ''' </summary>
    Private Shared Sub Mappa(Finestra As Form, CodiceCampo As Integer, TagXml As String)
        ' Software field nodes carry the field code as their Tag, and XML nodes carry the element
        ' path, so each is found by its Tag.
        Dim Software As TreeNode = Campo(Of TreeView)(Finestra, "tvwCampiSoftware").Nodes.Cast(Of TreeNode).First(Function(n) n.Tag.ToString = CodiceCampo.ToString)
        Dim Xml As TreeNode = Campo(Of TreeView)(Finestra, "tvwCampiXML").Nodes.Cast(Of TreeNode).First(Function(n) n.Tag.ToString = TagXml)
        ' The two node clicks select the pair, and the Aggiungi handler then stores it as a
        ' mapping.
        Esegui(Finestra, "tvwCampiSoftware_NodeMouseClick", New TreeNodeMouseClickEventArgs(Software, MouseButtons.Left, 1, 0, 0))
        Esegui(Finestra, "tvwCampiXML_NodeMouseClick", New TreeNodeMouseClickEventArgs(Xml, MouseButtons.Left, 1, 0, 0))
        Esegui(Finestra, "btnMappaturaAggiungi_Click")
    End Sub

    ''' <summary>
    ''' Closes each folder dialog with OK as it shows, so it keeps the SelectedPath the form gave it.
    ''' </summary>
    Private Shared Function RispondiOKAiDialoghi() As Timer
        ' A Windows Forms timer ticks on the UI thread; a modal dialog keeps the message loop
        ' running, so it still ticks while a dialog is open.
        Dim Risponditore As New Timer With {.Interval = 200}
        AddHandler Risponditore.Tick, Sub()
                                          ' The forms picked are those whose type is nested in
                                          ' CommonDialog. ToList takes a copy, so closing dialogs
                                          ' does not change OpenForms while it is being looped
                                          ' over.
                                          For Each Dialogo As Form In Application.OpenForms.Cast(Of Form).Where(Function(f) f.GetType.DeclaringType Is GetType(CommonDialog)).ToList
                                              ' Setting DialogResult on a modal form closes it
                                              ' with that result.
                                              Dialogo.DialogResult = DialogResult.OK
                                          Next
                                      End Sub
        Risponditore.Start()
        ' The timer is returned so the caller's Using block stops it and disposes it at the end.
        Return Risponditore
    End Function

    Private Shared Sub SalvaFoto(Percorso As String)
        ' A 4×4 JPEG is enough to be a valid image file for the photo imports.
        Using Foto As New Bitmap(4, 4)
            Foto.Save(Percorso, Imaging.ImageFormat.Jpeg)
        End Using
    End Sub

End Class
