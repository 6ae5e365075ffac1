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
    ''' Closes each message box as it shows, keeping its text.
    ''' </summary>
    Private Sub Risponditore_Tick(sender As Object, e As EventArgs) Handles Risponditore.Tick
        For Each Finestra As Form In Application.OpenForms.Cast(Of Form).ToList
            If Finestra.GetType.Name.Contains("MessageBox") Then
                Messaggi.Add(String.Join(" ", Finestra.Controls.Cast(Of Control).Select(Function(c) c.Text)) & " " & Finestra.Text)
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
