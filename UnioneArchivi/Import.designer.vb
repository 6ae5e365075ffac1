<Global.Microsoft.VisualBasic.CompilerServices.DesignerGenerated()> _
Partial Class Import
    '''<summary>
    '''Variabile di progettazione necessaria.
    '''</summary>
    Private components As System.ComponentModel.IContainer

    '''<summary>
    '''Pulire le risorse in uso.
    '''</summary>
    '''<param name="disposing">ha valore true se le risorse gestite devono essere eliminate, false in caso contrario.</param>
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    '''<summary>
    '''Metodo richiesto per il supporto della finestra di progettazione. Non modificare
    '''il contenuto del metodo con l'editor di codice.
    '''</summary>
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        components = New System.ComponentModel.Container()
        AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font
        Text = "Import"
    End Sub
End Class
