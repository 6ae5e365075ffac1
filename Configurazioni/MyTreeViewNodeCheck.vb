''' <summary>
''' Tree node that starts unchecked, with both image keys set to "OFF" so MyTreeViewCheck can toggle
''' it, and that carries an IndiceDescrizione number.
''' </summary>
Public Class MyTreeViewNodeCheck
    Inherits TreeNode

    Private _IndiceDescrizione As Integer

    Public Sub New()
        Me.ImageKey = "OFF"
        Me.SelectedImageKey = "OFF"
    End Sub
    Public Property IndiceDescrizione() As Integer
        Get
            Return _IndiceDescrizione
        End Get
        Set(ByVal Value As Integer)
            _IndiceDescrizione = Value
        End Set
    End Property

End Class
