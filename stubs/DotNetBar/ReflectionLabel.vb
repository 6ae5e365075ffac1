' Stand-in for DevComponents DotNetBar Controls.ReflectionLabel and its BackgroundStyle: a Label painted from the style.
Imports System.Drawing.Drawing2D

Namespace DevComponents.DotNetBar
    ''' <summary>
    ''' Look of a ReflectionLabel. Empty colours fall back to the label's own; any change repaints
    ''' the owner.
    ''' </summary>
    Public Class ElementStyle
        Private ReadOnly Owner As Control
        Private _TextAlignment As eStyleTextAlignment
        Private _CornerType As eCornerType
        Private _BackColor, _TextColor, _BorderColor As Color
        Private _Border As eStyleBorderType
        Private _BorderWidth, _PaddingTop, _PaddingLeft, _PaddingRight As Integer
        Private _BackgroundImage As Image

        Public Sub New(Owner As Control)
            Me.Owner = Owner
        End Sub

        Private Sub Changed()
            Owner.Invalidate()
        End Sub

        Public Property TextAlignment As eStyleTextAlignment
            Get
                Return _TextAlignment
            End Get
            Set(Value As eStyleTextAlignment)
                _TextAlignment = Value : Changed()
            End Set
        End Property

        Public Property CornerType As eCornerType
            Get
                Return _CornerType
            End Get
            Set(Value As eCornerType)
                _CornerType = Value : Changed()
            End Set
        End Property

        ''' <summary>Kept for callers; the stand-in fills with one colour.</summary>
        Public Property BackColorGradientAngle As Integer

        Public Property BackColor As Color
            Get
                Return _BackColor
            End Get
            Set(Value As Color)
                _BackColor = Value : Changed()
            End Set
        End Property

        Public Property TextColor As Color
            Get
                Return _TextColor
            End Get
            Set(Value As Color)
                _TextColor = Value : Changed()
            End Set
        End Property

        Public Property BorderColor As Color
            Get
                Return _BorderColor
            End Get
            Set(Value As Color)
                _BorderColor = Value : Changed()
            End Set
        End Property

        Public Property Border As eStyleBorderType
            Get
                Return _Border
            End Get
            Set(Value As eStyleBorderType)
                _Border = Value : Changed()
            End Set
        End Property

        Public Property BorderWidth As Integer
            Get
                Return _BorderWidth
            End Get
            Set(Value As Integer)
                _BorderWidth = Value : Changed()
            End Set
        End Property

        Public Property PaddingTop As Integer
            Get
                Return _PaddingTop
            End Get
            Set(Value As Integer)
                _PaddingTop = Value : Changed()
            End Set
        End Property

        Public Property PaddingLeft As Integer
            Get
                Return _PaddingLeft
            End Get
            Set(Value As Integer)
                _PaddingLeft = Value : Changed()
            End Set
        End Property

        Public Property PaddingRight As Integer
            Get
                Return _PaddingRight
            End Get
            Set(Value As Integer)
                _PaddingRight = Value : Changed()
            End Set
        End Property

        Public Property BackgroundImage As Image
            Get
                Return _BackgroundImage
            End Get
            Set(Value As Image)
                _BackgroundImage = Value : Changed()
            End Set
        End Property
    End Class
End Namespace

Namespace DevComponents.DotNetBar.Controls
    ''' <summary>
    ''' A Label that paints BackgroundStyle: background colour or image, border, text colour,
    ''' horizontal alignment and paddings. The text is centred vertically.
    ''' </summary>
    Public Class ReflectionLabel
        Inherits Label

        Public ReadOnly Property BackgroundStyle As ElementStyle
        ''' <summary>
        ''' Never read in this stub, so no reflection appears; the DotNetBar ReflectionLabel draws a
        ''' mirrored copy of its text beneath it when this is on.
        ''' </summary>
        Public Property ReflectionEnabled As Boolean

        Public Sub New()
            MyBase.New()
            BackgroundStyle = New ElementStyle(Me)
            SetStyle(ControlStyles.OptimizedDoubleBuffer Or ControlStyles.AllPaintingInWmPaint Or ControlStyles.ResizeRedraw, True)
        End Sub

        Protected Overrides Sub OnPaint(e As PaintEventArgs)
            Dim Style = BackgroundStyle
            Dim G = e.Graphics
            Dim Area As New Rectangle(0, 0, ClientSize.Width - 1, ClientSize.Height - 1)
            If Area.Width <= 0 OrElse Area.Height <= 0 Then Return
            G.SmoothingMode = SmoothingMode.AntiAlias

            Using Outline = RoundedPath(Area, If(Style.CornerType = eCornerType.Rounded, 3, 0))
                If Not Style.BackColor.IsEmpty Then
                    Using Fill As New SolidBrush(Style.BackColor)
                        G.FillPath(Fill, Outline)
                    End Using
                End If
                If Style.BackgroundImage IsNot Nothing Then
                    If BackgroundImageLayout = ImageLayout.Stretch OrElse BackgroundImageLayout = ImageLayout.Zoom Then
                        G.DrawImage(Style.BackgroundImage, ClientRectangle)
                    Else
                        G.DrawImage(Style.BackgroundImage, 0, 0)
                    End If
                End If
                If Style.Border <> eStyleBorderType.None Then
                    Dim PenColor = If(Style.BorderColor.IsEmpty, ForeColor, Style.BorderColor)
                    Using BorderPen As New Pen(PenColor, Math.Max(1, Style.BorderWidth))
                        G.DrawPath(BorderPen, Outline)
                    End Using
                End If
            End Using

            Dim Flags = TextFormatFlags.VerticalCenter Or TextFormatFlags.WordBreak Or TextFormatFlags.NoPrefix
            Select Case Style.TextAlignment
                Case eStyleTextAlignment.Center : Flags = Flags Or TextFormatFlags.HorizontalCenter
                Case eStyleTextAlignment.Far : Flags = Flags Or TextFormatFlags.Right
            End Select
            Dim TextArea As New Rectangle(Style.PaddingLeft, Style.PaddingTop, ClientSize.Width - Style.PaddingLeft - Style.PaddingRight, ClientSize.Height - Style.PaddingTop)
            Dim Needed = TextRenderer.MeasureText(G, Text, Font, New Size(Math.Max(1, TextArea.Width), 0), Flags)
            ' A top padding the label has no room for would push the text out of sight.
            If TextArea.Height < Needed.Height Then TextArea = New Rectangle(TextArea.X, 0, TextArea.Width, ClientSize.Height)
            Dim Ink = If(Not Enabled, SystemColors.GrayText, If(Style.TextColor.IsEmpty, ForeColor, Style.TextColor))
            ' Text is drawn as plain text here, while the DotNetBar ReflectionLabel reads its Text
            ' as text markup, so tags such as <b> would show literally in this stub.
            TextRenderer.DrawText(G, Text, Font, TextArea, Ink, Flags)
        End Sub

        Private Shared Function RoundedPath(Bounds As Rectangle, Radius As Integer) As GraphicsPath
            Dim Path As New GraphicsPath()
            If Radius <= 0 Then
                Path.AddRectangle(Bounds)
                Return Path
            End If
            Dim D = Radius * 2
            Path.AddArc(Bounds.X, Bounds.Y, D, D, 180, 90)
            Path.AddArc(Bounds.Right - D, Bounds.Y, D, D, 270, 90)
            Path.AddArc(Bounds.Right - D, Bounds.Bottom - D, D, D, 0, 90)
            Path.AddArc(Bounds.X, Bounds.Bottom - D, D, D, 90, 90)
            Path.CloseFigure()
            Return Path
        End Function
    End Class
End Namespace
