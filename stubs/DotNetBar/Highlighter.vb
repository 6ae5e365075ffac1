' Stand-in for DevComponents DotNetBar Validator.Highlighter: tints the focused control's BackColor.
Imports System.ComponentModel

Namespace DevComponents.DotNetBar.Validator
    Public Enum eHighlightColor
        Orange
    End Enum

    ''' <summary>
    ''' Controls registered with SetHighlightOnFocus get a light orange BackColor while they hold
    ''' the focus; their own BackColor comes back when they lose it.
    ''' </summary>
    Public Class Highlighter
        Inherits Component

        Private ReadOnly Registered As New HashSet(Of Control)
        Private ReadOnly SavedColors As New Dictionary(Of Control, Color)

        Public Property LicenseKey As String
        Public Property FocusHighlightColor As eHighlightColor
        Public Property ContainerControl As Control

        Public Sub SetHighlightOnFocus(Target As Control, Highlight As Boolean)
            If Target Is Nothing Then Return
            If Highlight AndAlso Registered.Add(Target) Then
                AddHandler Target.Enter, AddressOf Target_Enter
                AddHandler Target.Leave, AddressOf Target_Leave
            ElseIf Not Highlight AndAlso Registered.Remove(Target) Then
                Target_Leave(Target, EventArgs.Empty)
                RemoveHandler Target.Enter, AddressOf Target_Enter
                RemoveHandler Target.Leave, AddressOf Target_Leave
            End If
        End Sub

        Private Sub Target_Enter(sender As Object, e As EventArgs)
            Dim Target = DirectCast(sender, Control)
            If SavedColors.ContainsKey(Target) Then Return
            SavedColors(Target) = Target.BackColor
            ' This stub ignores FocusHighlightColor and always uses this one tint, whereas the
            ' DotNetBar Highlighter takes its highlight colour from that property.
            Target.BackColor = Color.FromArgb(255, 226, 184)
        End Sub

        Private Sub Target_Leave(sender As Object, e As EventArgs)
            Dim Target = DirectCast(sender, Control)
            Dim Original As Color
            If Not SavedColors.TryGetValue(Target, Original) Then Return
            SavedColors.Remove(Target)
            Target.BackColor = Original
        End Sub

        Protected Overrides Sub Dispose(disposing As Boolean)
            If disposing Then
                For Each Target In Registered.ToList()
                    SetHighlightOnFocus(Target, False)
                Next
            End If
            MyBase.Dispose(disposing)
        End Sub
    End Class
End Namespace
