' Stand-in for Telerik RadPageView/RadPageViewPage: a WinForms TabControl whose pages are TabPages.
Namespace Telerik.WinControls.UI

  Public Class RadPageView
    Inherits TabControl

    Public ReadOnly Property Pages As TabControl.TabPageCollection
      Get
        Return TabPages
      End Get
    End Property

    ''' <summary>TabControl hides Control.Padding behind a Point; the callers set a Padding.</summary>
    Public Shadows Property Padding As Padding
      Get
        Return DirectCast(Me, Control).Padding
      End Get
      Set(value As Padding)
        DirectCast(Me, Control).Padding = value
      End Set
    End Property
  End Class

  Public Class RadPageViewPage
    Inherits TabPage
  End Class

End Namespace
