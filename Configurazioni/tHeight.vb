''' <summary>
''' Contiene le definizioni delle altezze standard
''' </summary>
''' <remarks></remarks>
Public Class tHeight
    ''' <summary>
    ''' Heights in pixels, computed once in the constructor and exposed read-only.
    ''' </summary>
    Private ReadOnly _Button As Int32
    Private ReadOnly _TextBox As Int32
    Private ReadOnly _GridCaption As Int32
    Private ReadOnly _GridRow As Int32
    Private ReadOnly _ComboBox As Int32
    Private ReadOnly _BubbleBar As Int32

    ''' <summary>
    ''' Each base height is multiplied by the height factor and rounded by CInt to the nearest
    ''' integer, with halves going to even. With factor 1.25, the bubble bar is 24 × 1.25 = 30 and
    ''' the button is 18 × 1.25 = 22.5, which becomes 22.
    ''' </summary>
    Public Sub New()
        _Button = CInt(18 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        ' Text box and combo box share a base of 25 pixels; grid caption and grid row share 17.
        _TextBox = CInt(25 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        _GridCaption = CInt(17 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        _GridRow = CInt(17 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        _ComboBox = CInt(25 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
        _BubbleBar = CInt(24 * MyObjDefinition.MyGlobalScreen_Height_FattoreMoltiplicativo)
    End Sub

    Public ReadOnly Property Button() As Int32
        Get
            Return _Button
        End Get
    End Property

    Public ReadOnly Property TextBox() As Int32
        Get
            Return _TextBox
        End Get
    End Property

    Public ReadOnly Property GridCaption() As Int32
        Get
            Return _GridCaption
        End Get
    End Property

    Public ReadOnly Property GridRow() As Int32
        Get
            Return _GridRow
        End Get
    End Property

    Public ReadOnly Property ComboBox() As Int32
        Get
            Return _ComboBox
        End Get
    End Property

    Public ReadOnly Property BubbleBar() As Int32
        Get
            Return _BubbleBar
        End Get
    End Property

End Class
