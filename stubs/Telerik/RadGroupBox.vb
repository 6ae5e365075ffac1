' Stand-in for Telerik RadGroupBox: a scrollable Panel that paints its element's frame and caption.
Namespace Telerik.WinControls.UI

  ''' <summary>
  ''' While GroupBoxElement is Visible the panel paints a (rounded) content area with its border and
  ''' the Text as a caption on the top edge; while Hidden it is a plain panel.
  ''' </summary>
  Public Class RadGroupBox
    Inherits Panel

    Public ReadOnly Property GroupBoxElement As RadGroupBoxElement

    Public Sub New()
      SetStyle(ControlStyles.UserPaint Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.OptimizedDoubleBuffer Or ControlStyles.ResizeRedraw, True)
      GroupBoxElement = New RadGroupBoxElement With {.HostControl = Me}
    End Sub

    Protected Overrides Sub OnTextChanged(e As EventArgs)
      MyBase.OnTextChanged(e)
      Invalidate()
    End Sub

    Protected Overrides Sub OnScroll(se As ScrollEventArgs)
      MyBase.OnScroll(se)
      Invalidate()
    End Sub

    Protected Overrides Sub OnPaint(e As PaintEventArgs)
      MyBase.OnPaint(e)
      Dim Element = GroupBoxElement
      If Element.Visibility <> ElementVisibility.Visible Then Return

      Dim Caption As String = If(Text, String.Empty)
      Dim CaptionSize As Size = If(Caption.Length > 0, TextRenderer.MeasureText(Caption, Font), Size.Empty)
      Dim Top As Integer = CaptionSize.Height \ 2
      Dim Box As New Rectangle(0, Top, ClientSize.Width - 1, ClientSize.Height - Top - 1)
      If Box.Width <= 0 OrElse Box.Height <= 0 Then Return

      Dim Radius As Integer = If(Element.Shape Is Nothing, 0, Element.Shape.Radius)
      Dim G = e.Graphics
      G.SmoothingMode = System.Drawing.Drawing2D.SmoothingMode.AntiAlias
      Using Path = RoundedPath(Box, Radius)
        If Not Element.Content.BackColor.IsEmpty Then
          Using Fill As New SolidBrush(Element.Content.BackColor)
            G.FillPath(Fill, Path)
          End Using
        End If
        Dim Border = Element.Content.Border
        If Border.Visibility = ElementVisibility.Visible AndAlso Border.Width > 0 Then
          Using Line As New Pen(If(Border.ForeColor.IsEmpty, Color.Gray, Border.ForeColor), Border.Width)
            G.DrawPath(Line, Path)
          End Using
        End If
      End Using

      If CaptionSize.Width > 0 Then
        Dim Margin As Integer = Math.Max(8, Radius)
        Dim X As Integer
        Select Case Element.HeaderTextAlignment
          Case ContentAlignment.TopCenter, ContentAlignment.MiddleCenter, ContentAlignment.BottomCenter
            X = (ClientSize.Width - CaptionSize.Width) \ 2
          Case ContentAlignment.TopRight, ContentAlignment.MiddleRight, ContentAlignment.BottomRight
            X = ClientSize.Width - CaptionSize.Width - Margin
          Case Else
            X = Margin
        End Select
        Dim CaptionRect As New Rectangle(X, 0, CaptionSize.Width, CaptionSize.Height)
        Using Back As New SolidBrush(BackColor)
          G.FillRectangle(Back, CaptionRect)
        End Using
        TextRenderer.DrawText(G, Caption, Font, CaptionRect, ForeColor)
      End If
    End Sub

    Private Shared Function RoundedPath(Box As Rectangle, Radius As Integer) As System.Drawing.Drawing2D.GraphicsPath
      Dim Path As New System.Drawing.Drawing2D.GraphicsPath()
      Dim D As Integer = Math.Min(Radius * 2, Math.Min(Box.Width, Box.Height))
      If D <= 0 Then
        Path.AddRectangle(Box)
        Return Path
      End If
      Path.AddArc(Box.X, Box.Y, D, D, 180, 90)
      Path.AddArc(Box.Right - D, Box.Y, D, D, 270, 90)
      Path.AddArc(Box.Right - D, Box.Bottom - D, D, D, 0, 90)
      Path.AddArc(Box.X, Box.Bottom - D, D, D, 90, 90)
      Path.CloseFigure()
      Return Path
    End Function
  End Class

  Public Class RadGroupBoxElement
    Inherits RadElement

    Public Sub New()
      Content = New GroupBoxContentElement With {.ParentElement = Me}
    End Sub

    Public ReadOnly Property Content As GroupBoxContentElement
    ''' <summary>
    ''' Only stored: OnPaint never reads it, so a visible border is always drawn as one line of
    ''' Border.Width around the rounded path, whereas in Telerik the box style chooses how the
    ''' border lines are drawn.
    ''' </summary>
    Public Property BorderBoxStyle As BorderBoxStyle = BorderBoxStyle.SingleBorder
    Public Property HeaderTextAlignment As ContentAlignment = ContentAlignment.TopLeft
    Public Property Shape As RoundRectShape
  End Class

  ''' <summary>Content area of the group box: its fill colour and border.</summary>
  Public Class GroupBoxContentElement
    Inherits RadElement

    Public Sub New()
      Border = New BorderElement With {.ParentElement = Me}
    End Sub

    Public ReadOnly Property Border As BorderElement
  End Class

  ''' <summary>Border line: ForeColor, Width and Visibility.</summary>
  Public Class BorderElement
    Inherits RadElement

    Public Property Width As Single = 1.0F
  End Class

End Namespace
