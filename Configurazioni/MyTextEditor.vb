' A MyTextBox subclass with no added behaviour; everything comes from MyTextBox.
Option Explicit On
Option Strict On
Public Class MyTextEditor
    Inherits MyTextBox

    Public Sub New()
        MyBase.New()

    End Sub

End Class
