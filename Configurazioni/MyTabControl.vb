Public Class MyTabControl
    Inherits Telerik.WinControls.UI.RadPageView


    ''' <summary>
    ''' Crea il controllo di tipo TabControl
    ''' </summary>
    Public Sub New()
        Me.Font = MyObjDefinition.FontStd.Panel
        Me.Cursor = Cursors.Default
        Me.BackColor = Color.FromArgb(248, 250, 252)
        ' Padding of 8, not scaled by the screen factor.
        Me.Padding = New Padding(8)
        Me.Width = 0
        Me.Height = 0
    End Sub

    Private _PosizioneRiga As Int32
    ''' <summary>
    ''' Proprieta' che facilita il riposizionamento dei pannelli in base al numero della riga su cui vengono aggiunti
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PosizioneRiga() As Int32
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Int32)
            _PosizioneRiga = Value
        End Set
    End Property

    ''' <summary>
    '''  Aggiunge un nuovo TabControl sulla pagina
    '''  Nota: viene fatto in questo modo per meglio caostelizzare l'aspetto del TabControl
    ''' </summary>
    ''' <remarks></remarks>
    Public Function AddTab(ByVal Text As String) As MyTabControlPage
        ' Pages are created as MyTabControlPage so each gets the standard font, colors and
        ' padding. Duplicate titles are not checked. The page is returned so the caller can fill
        ' it.
        Dim Page As New MyTabControlPage
        Page.Text = Text
        Me.Pages.Add(Page)
        Return Page
    End Function

End Class
