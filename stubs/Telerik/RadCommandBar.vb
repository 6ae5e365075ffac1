' Stand-in for Telerik RadCommandBar and its row, strip and button elements: a Panel hosting one ToolStrip.
Namespace Telerik.WinControls.UI

  ''' <summary>
  ''' Shows the buttons of every visible strip, row by row, as image buttons with tooltips on a
  ''' ToolStrip at its top-left (a separator between strips). Other controls can be added freely.
  ''' </summary>
  Public Class RadCommandBar
    Inherits Panel

    Private ReadOnly ButtonStrip As ToolStrip
    Private ReadOnly RootElement As RadElement

    Public Sub New()
      ButtonStrip = New ToolStrip With {
        .Dock = DockStyle.None, .AutoSize = True, .GripStyle = ToolStripGripStyle.Hidden,
        .CanOverflow = False, .Location = Point.Empty, .Renderer = New FlatRenderer()}
      Controls.Add(ButtonStrip)
      RootElement = New RadElement With {.HostControl = Me}
      Rows = New RadElementList(Of CommandBarRowElement)(RootElement)
    End Sub

    Public ReadOnly Property Rows As RadElementList(Of CommandBarRowElement)

    Friend Sub RefreshItems()
      ButtonStrip.SuspendLayout()
      ButtonStrip.Items.Clear()
      For Each Row As CommandBarRowElement In Rows
        If Row.Visibility <> ElementVisibility.Visible Then Continue For
        For Each Strip As CommandBarStripElement In Row.Strips
          If Strip.Visibility <> ElementVisibility.Visible Then Continue For
          Dim First As Boolean = True
          For Each Button As CommandBarButton In Strip.Items
            If Button.Visibility <> ElementVisibility.Visible Then Continue For
            If First AndAlso ButtonStrip.Items.Count > 0 Then ButtonStrip.Items.Add(New ToolStripSeparator())
            First = False
            ButtonStrip.Items.Add(Button.Item)
          Next
        Next
      Next
      ButtonStrip.ResumeLayout()
      PerformLayout()
    End Sub

    Protected Overrides Sub OnBackColorChanged(e As EventArgs)
      MyBase.OnBackColorChanged(e)
      ButtonStrip.BackColor = BackColor
    End Sub

    Protected Overrides Sub OnLayout(levent As LayoutEventArgs)
      MyBase.OnLayout(levent)
      ButtonStrip.Top = Math.Max(0, (ClientSize.Height - ButtonStrip.Height) \ 2)
    End Sub

    ''' <summary>Plain background in the strip's BackColor, no border; hover/press highlight kept.</summary>
    Private Class FlatRenderer
      Inherits ToolStripProfessionalRenderer

      Protected Overrides Sub OnRenderToolStripBackground(e As ToolStripRenderEventArgs)
        Using Fill As New SolidBrush(e.ToolStrip.BackColor)
          e.Graphics.FillRectangle(Fill, e.AffectedBounds)
        End Using
      End Sub

      Protected Overrides Sub OnRenderToolStripBorder(e As ToolStripRenderEventArgs)
      End Sub
    End Class
  End Class

  Public Class CommandBarRowElement
    Inherits RadElement

    Public Sub New()
      Strips = New RadElementList(Of CommandBarStripElement)(Me)
    End Sub

    Public ReadOnly Property Strips As RadElementList(Of CommandBarStripElement)
  End Class

  ''' <summary>A group of buttons; overflow, drag and border colour are only stored.</summary>
  Public Class CommandBarStripElement
    Inherits RadElement

    Public Sub New()
      Items = New RadElementList(Of CommandBarButton)(Me)
    End Sub

    Public ReadOnly Property Items As RadElementList(Of CommandBarButton)
    Public ReadOnly Property OverflowButton As New RadElement()
    Public Property AllowDrag As Boolean = True
    Public Property BorderColor As Color
  End Class

  ''' <summary>Image button with tooltip; shows the tooltip text as its caption beside the image.</summary>
  Public Class CommandBarButton
    Inherits RadElement

    Friend ReadOnly Item As New ToolStripButton With {.AutoToolTip = False, .ImageScaling = ToolStripItemImageScaling.None}
    Private _ToolTipText As String

    Public Event Click As EventHandler

    Public Sub New()
      AddHandler Item.Click, Sub(sender, e) RaiseEvent Click(Me, e)
    End Sub

    Public Property ToolTipText As String
      Get
        Return _ToolTipText
      End Get
      Set(value As String)
        _ToolTipText = value
        Item.ToolTipText = value
        UpdateCaption()
      End Set
    End Property

    Public Property Image As Image
      Get
        Return Item.Image
      End Get
      Set(value As Image)
        Item.Image = value
        UpdateCaption()
      End Set
    End Property

    Private Sub UpdateCaption()
      Item.Text = _ToolTipText
      Item.DisplayStyle = If(Item.Image Is Nothing, ToolStripItemDisplayStyle.Text, ToolStripItemDisplayStyle.ImageAndText)
    End Sub
  End Class

End Namespace
