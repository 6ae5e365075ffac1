' Stand-in for Telerik RadTextBox: a WinForms TextBox with the text-box element the callers configure.
Namespace Telerik.WinControls.UI

  Public Class RadTextBox
    Inherits TextBox

    Public ReadOnly Property TextBoxElement As New RadTextBoxElement()
  End Class

  ''' <summary>Inner padding is only stored: the native edit box lays out its own text.</summary>
  Public Class RadTextBoxElement
    Inherits RadElement

    Public Property Padding As Padding
  End Class

End Namespace
