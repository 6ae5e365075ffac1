''' <summary>
''' WinForms toolbar button that starts as a push button and carries an integer IndiceDescrizione,
''' stored and returned unchanged, for callers to use.
''' </summary>
Public Class MyToolBarButton
    Inherits System.Windows.Forms.ToolBarButton

    Public Sub New()
        Me.Style = ToolBarButtonStyle.PushButton
    End Sub

    Private _IndiceDescrizione As Int32
    Public Property IndiceDescrizione() As Int32
        Get
            Return _IndiceDescrizione
        End Get
        Set(ByVal Value As Int32)
            _IndiceDescrizione = Value
        End Set
    End Property

End Class
