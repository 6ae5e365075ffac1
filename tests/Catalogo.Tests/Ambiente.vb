Imports Configurazioni
Imports Xunit

' Every test changes the current directory, which ConfigurazioniSoftware reads: they run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' A fresh copy of the program's folder (the data beside Avvio.exe) in a temporary folder, set
''' going by the start's own Prepara; and a watcher that answers the message boxes the code shows.
''' </summary>
Public Class Ambiente
    Implements IDisposable

    Public ReadOnly Cartella As String = IO.Path.Combine(IO.Path.GetTempPath(), "catalogo-" & Guid.NewGuid.ToString("N"))
    Public ReadOnly Messaggi As New List(Of String)
    Private WithEvents Risponditore As New Timer With {.Interval = 200}

    Public Sub New()
        Dim Origine As String = AppDomain.CurrentDomain.BaseDirectory.TrimEnd("/"c)
        For Each File As String In IO.Directory.GetFiles(Origine & "/Dati", "*", IO.SearchOption.AllDirectories).Append(Origine & "/Lingue.xml")
            Dim Destinazione As String = Cartella & File.Substring(Origine.Length)
            IO.Directory.CreateDirectory(IO.Path.GetDirectoryName(Destinazione))
            IO.File.Copy(File, Destinazione)
        Next
        Risponditore.Start()
    End Sub

    ''' <summary>
    ''' The program set going as its start does it, licence check included.
    ''' </summary>
    Public Function Avvia() As ConfigurazioniSoftware
        Dim Config As ConfigurazioniSoftware = Avvio.Programma.Prepara(Cartella)
        Avvio.Programma.ControllaLicenza(Config)
        Return Config
    End Function

    ''' <summary>
    ''' Writes records 1 to Quante into LIBRI's chunk files through Archivi: Titolo "Libro n",
    ''' Autore "Autore n mod 3", Prezzo n, Letto for even n.
    ''' </summary>
    Public Sub AggiungiSchede(Config As ConfigurazioniSoftware, Quante As Integer)
        Dim GestioneArchivi As New Archivi With {.ConfigurazioniSoftware = Config}
        GestioneArchivi.GeneraArchivioCompleto("LIBRI")
        For Codice As Integer = 1 To Quante
            Dim Indice As Integer = CInt(Math.Ceiling(Codice / Config.RecordMAX))
            If Not GestioneArchivi.Gestione_List.ContainsKey(Indice) Then GestioneArchivi.Gestione_List.Add(Indice, GestioneArchivi.Gestione_List(0).Clone)
            Dim Riga As DataRow = GestioneArchivi.Gestione_List(Indice).NewRow
            Riga("Codice") = Codice
            Riga("C1") = "Libro " & Codice
            Riga("C2") = "Autore " & (Codice Mod 3)
            Riga("C5") = Codice
            Riga("C7") = (Codice Mod 2 = 0)
            GestioneArchivi.Gestione_List(Indice).Rows.Add(Riga)
        Next
        For Each Blocco As DataTable In GestioneArchivi.Gestione_List.Values.Where(Function(t) t.Rows.Count > 0)
            GestioneArchivi.SaveTable("LIBRI", Blocco)
        Next
    End Sub

    ''' <summary>
    ''' LIBRI saved as a collection that keeps photos.
    ''' </summary>
    Public Sub LIBRIConFoto(Config As ConfigurazioniSoftware)
        Dim GestioneCataloghi As New Cataloghi With {.ConfigurazioniSoftware = Config}
        Dim Libri As CatalogoClass = GestioneCataloghi.GetCatalogo("LIBRI")
        Libri.HasFoto = True
        GestioneCataloghi.Save(Libri)
    End Sub

    ''' <summary>
    ''' The main window with LIBRI loaded, as choosing it in Collezione does.
    ''' </summary>
    Public Function FinestraConCatalogo(Config As ConfigurazioniSoftware) As Avvio.FormPrincipale
        Dim Finestra As New Avvio.FormPrincipale With {.ConfigurazioniSoftware = Config, .Size = New Size(1200, 800)}
        Finestra.CreateControl()
        Finestra.CaricaCatalogo("LIBRI")
        Return Finestra
    End Function

    ''' <summary>
    ''' Closes each message box as it shows, keeping its text.
    ''' </summary>
    Private Sub Risponditore_Tick(sender As Object, e As EventArgs) Handles Risponditore.Tick
        For Each Finestra As Form In Application.OpenForms.Cast(Of Form).ToList
            If Finestra.GetType.Name.Contains("MessageBox") Then
                ' The box draws its message itself: its text is in the form's own string fields.
                Messaggi.Add(String.Join(" ", Finestra.GetType.GetFields(Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Instance).Where(Function(c) c.FieldType Is GetType(String)).Select(Function(c) c.GetValue(Finestra))) & " " & Finestra.Text)
                Finestra.DialogResult = DialogResult.Yes
                Finestra.Close()
            End If
        Next
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Risponditore.Stop()
        IO.Directory.SetCurrentDirectory(IO.Path.GetTempPath())
        Try
            IO.Directory.Delete(Cartella, True)
        Catch ex As IO.IOException
        End Try
    End Sub

End Class

''' <summary>
''' The forms' private fields and properties, as the tests read them.
''' </summary>
Public Module Riflessione

    Private Const Membri As Reflection.BindingFlags = Reflection.BindingFlags.Instance Or Reflection.BindingFlags.Public Or Reflection.BindingFlags.NonPublic

    ''' <summary>
    ''' A field or property of the object or of a base type, by name or by "_" and the name.
    ''' </summary>
    Public Function Campo(Oggetto As Object, Nome As String) As Object
        Dim Tipo As Type = Oggetto.GetType
        Do
            For Each Nominato As String In {Nome, "_" & Nome}
                Dim Info As Reflection.FieldInfo = Tipo.GetField(Nominato, Membri)
                If Info IsNot Nothing Then Return Info.GetValue(Oggetto)
            Next
            Dim Proprieta As Reflection.PropertyInfo = Tipo.GetProperty(Nome, Membri Or Reflection.BindingFlags.DeclaredOnly)
            If Proprieta IsNot Nothing Then Return Proprieta.GetValue(Oggetto)
            Tipo = Tipo.BaseType
        Loop
    End Function

    Public Function Campo(Of T)(Oggetto As Object, Nome As String) As T
        Return CType(Campo(Oggetto, Nome), T)
    End Function

End Module
