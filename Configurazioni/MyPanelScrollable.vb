Imports Telerik.WinControls.UI

''' <summary>
''' Pannello scrollable generico senza o con bordo
''' </summary>
Public Class MyPanelScrollable

    Inherits Telerik.WinControls.UI.RadScrollablePanel

    ''' <summary>
    ''' Crea il controllo di tipo Pannello 
    ''' </summary>
    Public Sub New()
        Me.Font = MyObjDefinition.FontStd.Panel
        Me.Cursor = Cursors.Default
        Me.BackColor = Color.FromArgb(248, 250, 252)
        ' Padding of 10 on every side, not scaled by the screen factor.
        Me.Padding = New Padding(10)
        ' Starts at zero size; the caller sets the real size.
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

End Class
