' Stand-in for Telerik RadScrollablePanel: a Panel whose first child is a scrolling container that receives the added controls.
Namespace Telerik.WinControls.UI

  ''' <summary>
  ''' Controls(0) is always the RadScrollablePanelContainer, docked to fill inside the Padding;
  ''' every other control added to the panel goes into that container, which scrolls.
  ''' </summary>
  Public Class RadScrollablePanel
    Inherits Panel

    Friend ReadOnly ScrollContainer As RadScrollablePanelContainer

    Public Sub New()
      ScrollContainer = New RadScrollablePanelContainer With {.Dock = DockStyle.Fill, .AutoScroll = True}
      Controls.Add(ScrollContainer)
    End Sub

    Protected Overrides Function CreateControlsInstance() As Control.ControlCollection
      Return New RedirectingControlCollection(Me)
    End Function

    Private Class RedirectingControlCollection
      Inherits Control.ControlCollection

      Private ReadOnly Panel As RadScrollablePanel

      Public Sub New(owner As RadScrollablePanel)
        MyBase.New(owner)
        Panel = owner
      End Sub

      Public Overrides Sub Add(value As Control)
        If Panel.ScrollContainer Is Nothing OrElse value Is Panel.ScrollContainer Then
          MyBase.Add(value)
        Else
          Panel.ScrollContainer.Controls.Add(value)
        End If
      End Sub
    End Class
  End Class

  Public Class RadScrollablePanelContainer
    Inherits Panel
  End Class

End Namespace
