' A ToolTip with short timings: it appears after 100 ms, hides after 500 ms, and shows even when
' the form is inactive.
Option Explicit On
Option Strict On
Public Class MyToolTip
    Inherits ToolTip

    Public Sub New()
        MyBase.New()
        With Me
            .AutoPopDelay = 500
            .InitialDelay = 100
            .ReshowDelay = 500
            .ShowAlways = True
        End With
    End Sub
End Class
