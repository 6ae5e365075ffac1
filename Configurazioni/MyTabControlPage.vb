Public Class MyTabControlPage
    Inherits Telerik.WinControls.UI.RadPageViewPage

    ''' <summary>
    ''' Crea il controllo di tipo TabControlPage
    ''' Nota: viene fatto in questo modo per meglio caostelizzare l'aspetto del TabControl
    ''' </summary>
    Public Sub New()
        Me.Font = MyObjDefinition.FontStd.Panel
        Me.Cursor = Cursors.Default
        Me.BackColor = Color.FromArgb(248, 250, 252)
        Me.Padding = New Padding(8)
        ' Starts at zero size, like the other containers here.
        Me.Width = 0
        Me.Height = 0
    End Sub

End Class
