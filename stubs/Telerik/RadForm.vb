' Stand-in for Telerik RadForm: a plain WinForms Form with the title-bar element the callers configure.
Namespace Telerik.WinControls.UI

  Public Class RadForm
    Inherits Form

    Public ReadOnly Property FormElement As New RadFormElement()
  End Class

  Public Class RadFormElement
    Inherits RadElement

    Public ReadOnly Property TitleBar As New RadFormTitleBarElement()
  End Class

  ''' <summary>The native caption is used, so its font and text alignment are only stored.</summary>
  Public Class RadFormTitleBarElement
    Inherits RadElement

    Public ReadOnly Property TitlePrimitive As New RadElement()
  End Class

End Namespace
