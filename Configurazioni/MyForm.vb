' A shared base form for the program's windows, with a few helper controls: a borderless themed
' RadForm, a DotNetBar focus highlighter, a styled label and a numeric text box. MyForm stays
' hidden until its first Activated event. That handler fits the form to a secondary monitor,
' pushes controls below any MyBubbleBar toolbar, applies backgrounds and registers input controls
' with the shared MyHighlighter. Then it restores focus and shows the form. Resize repeats the
' toolbar offset, and Shown recenters the form when its center falls off the active monitor.
Imports System.Drawing.Drawing2D
Imports DevComponents.DotNetBar.Validator
Imports Telerik.WinControls
Imports Telerik.WinControls.Layouts
Imports Telerik.WinControls.UI

Public Class MyForm : Inherits Telerik.WinControls.UI.RadForm

  ''' <summary>
  ''' Read only by the Activated handler; when Nothing, the secondary-monitor resizing is skipped.
  ''' </summary>
  Public Property ConfigurazioniSoftware As ConfigurazioniSoftware
  ''' <summary>
  ''' One highlighter per form, bound to it in the constructor; the Activated walk registers each
  ''' text and combo box with it.
  ''' </summary>
  Private ReadOnly FormHighlighter As New MyHighlighter()
  ''' <summary>
  ''' Guards the Activated handler so its layout and registration run once, not on every
  ''' reactivation.
  ''' </summary>
  Private IsActivated As Boolean

  ''' <summary>
  ''' The shared constructor runs before the first MyForm is built, so Telerik DPI scaling is off
  ''' for every RadControl created after it.
  ''' </summary>
  Shared Sub New()
    Telerik.WinControls.RadControl.EnableDpiScaling = False
  End Sub

  Public Sub New()
    MyBase.New()

    ' Kept hidden until the first Activated event has finished layout, so the user does not see
    ' controls move.
    Me.Visible = False
    Me.FormBorderStyle = FormBorderStyle.None
    Me.BackColor = Color.FromArgb(241, 245, 249)
    Me.Padding = New Padding(10)
    Me.FormElement.TitleBar.Font = MyObjDefinition.FontStd.Form
    Me.FormElement.TitleBar.TitlePrimitive.Alignment = ContentAlignment.MiddleCenter
    Me.ShowIcon = False
    Me.MaximizeBox = False
    Me.MinimizeBox = True
    Me.KeyPreview = True
    Me.BackgroundImageLayout = ImageLayout.Stretch

    FormHighlighter.ContainerControl = Me
  End Sub

  ''' <summary>
  ''' Draws over the base painting: a 5-pixel horizontal accent strip, a vertical gradient below it,
  ''' a 1-pixel outer border and a light line at y = 1.
  ''' </summary>
  Protected Overrides Sub OnPaint(e As System.Windows.Forms.PaintEventArgs)
    MyBase.OnPaint(e)

    ' The size guard matters because a gradient brush cannot be built on a zero-sized rectangle.
    If Not Me.DesignMode AndAlso Me.Width > 0 AndAlso Me.Height > 0 Then
      Dim AccentBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 0, Me.ClientSize.Width, 5), Color.FromArgb(147, 197, 253), Color.FromArgb(191, 219, 254), System.Drawing.Drawing2D.LinearGradientMode.Horizontal)
      Try
        e.Graphics.FillRectangle(AccentBrush, 0, 0, Me.ClientSize.Width, 5)
      Finally
        If AccentBrush IsNot Nothing Then AccentBrush.Dispose()
      End Try

      Using FillBrush = New System.Drawing.Drawing2D.LinearGradientBrush(New Rectangle(0, 5, Me.ClientSize.Width, Me.ClientSize.Height), Color.FromArgb(248, 250, 252), Color.FromArgb(231, 238, 245), System.Drawing.Drawing2D.LinearGradientMode.Vertical)
        e.Graphics.FillRectangle(FillBrush, 0, 5, Me.ClientSize.Width, Me.ClientSize.Height)
      End Using

      Using BorderPen = New Pen(Color.FromArgb(148, 163, 184), 1)
        e.Graphics.DrawRectangle(BorderPen, 0, 0, Me.ClientSize.Width - 1, Me.ClientSize.Height - 1)
      End Using

      Using LightBorderPen = New Pen(Color.FromArgb(191, 219, 254), 1.25F)
        e.Graphics.DrawLine(LightBorderPen, 1, 1, Me.ClientSize.Width - 2, 1)
      End Using
    End If
  End Sub

  ''' <summary>
  ''' Extra gap under the toolbar grows with form width; for example, a 1280-pixel-wide form gets 9
  ''' and a 1920-pixel one gets 13.
  ''' </summary>
  Private Function GetToolbarOffset() As Integer
    If Me.Width <= 1024 Then Return 8
    If Me.Width <= 1366 Then Return 9
    If Me.Width <= 1600 Then Return 11

    Return 13
  End Function

  ''' <summary>
  ''' Takes the lowest MyBubbleBar among the form's direct children plus the width-based gap. For
  ''' example, a bar with Bottom 60 on a 1280-wide form gives 69. With no bar, ToolbarBottom stays 0
  ''' and nothing moves.
  ''' </summary>
  Private Sub ApplyToolbarTopOffset()
    Dim ToolbarBottom As Integer = 0
    For Each Control As Control In Me.Controls
      If TypeOf Control Is MyBubbleBar Then
        ToolbarBottom = Math.Max(ToolbarBottom, Control.Bottom + GetToolbarOffset())
      End If
    Next

    If ToolbarBottom > 0 Then ApplyToolbarTopOffsetRecursive(Me, ToolbarBottom)
  End Sub

  ''' <summary>
  ''' Returns True when the control or any ancestor, the form itself included, is a search or filter
  ''' area. Ancestors are matched by one of four type names, or by Name or Tag text. Every control
  ''' on a form whose own name contains "Search" or "Filter" is therefore skipped.
  ''' </summary>
  Private Function ShouldSkipToolbarOffset(control As Control) As Boolean
    If control Is Nothing Then Return True

    Dim SearchAreaNames As New HashSet(Of String)(StringComparer.OrdinalIgnoreCase) From {
      "panelRicerca",
      "panelRicercaSinistra",
      "gridRicerca_NEW",
      "gridRicerca",
      "cmbSort",
      "cmbRicercaTipo",
      "txtRicerca",
      "btnFiltriAzzera",
      "lblRicerca",
      "lblRicercaText",
      "lblRicercaTipo",
      "btnOK",
      "btnAnnulla"
    }

    ' The ancestor list starts with the control itself, so its own name is tested too.
    For Each AncestorControl In GetAncestors(control)
      Dim AncestorType As String = AncestorControl.GetType().Name
      If AncestorType = "Articolo" OrElse AncestorType = "Gestione" OrElse AncestorType = "SearchForm" OrElse AncestorType = "SearchControl" Then Return True

      Dim Nome As String = AncestorControl.Name
      ' A Nothing Tag becomes an empty string so the IndexOf tests below cannot fail.
      Dim Tag As String = If(AncestorControl.Tag Is Nothing, String.Empty, AncestorControl.Tag.ToString())

      If String.Equals(Nome, "panelRicerca", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(Nome, "panelRicercaSinistra", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(Nome, "panelFiltri", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(Nome, "panelSearch", StringComparison.OrdinalIgnoreCase) OrElse
         String.Equals(Nome, "panelFilter", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("panelRicerca", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("panelFiltri", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("gridRicerca", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("txtRicerca", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("cmbRicerca", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("txtSearch", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.StartsWith("cmbSearch", StringComparison.OrdinalIgnoreCase) OrElse
         Nome.IndexOf("Ricerca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Nome.IndexOf("Cerca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Nome.IndexOf("Filtri", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Nome.IndexOf("Filter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Nome.IndexOf("Search", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Tag.IndexOf("Ricerca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Tag.IndexOf("Cerca", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Tag.IndexOf("Filtri", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Tag.IndexOf("Filter", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         Tag.IndexOf("Search", StringComparison.OrdinalIgnoreCase) >= 0 OrElse
         SearchAreaNames.Contains(Nome) Then

        Return True
      End If
    Next

    Return False
  End Function

  ''' <summary>
  ''' Walks Parent links up to the top-level control and returns the chain nearest-first, starting
  ''' with the control passed in.
  ''' </summary>
  Private Function GetAncestors(control As Control) As IEnumerable(Of Control)
    Dim Ancestors As New List(Of Control)
    Dim Current As Control = control

    While Current IsNot Nothing
      Ancestors.Add(Current)
      Current = Current.Parent
    End While

    Return Ancestors
  End Function

  ''' <summary>
  ''' Visits only Container's direct children and does not descend into them. Any non-toolbar,
  ''' non-skipped control whose Top is above ToolbarBottom is moved down to it; its height is
  ''' unchanged.
  ''' </summary>
  Private Sub ApplyToolbarTopOffsetRecursive(Container As Control, ToolbarBottom As Integer)
    For Each Control As Control In Container.Controls
      If Control Is Nothing OrElse TypeOf Control Is MyBubbleBar OrElse ShouldSkipToolbarOffset(Control) Then Continue For
      If Control.Top < ToolbarBottom AndAlso Control.Top <= ToolbarBottom + 160 Then Control.Top = ToolbarBottom
    Next
  End Sub

  Private Sub MyForm_Resize(sender As Object, e As System.EventArgs) Handles Me.Resize
    ApplyToolbarTopOffset()
  End Sub

  ''' <summary>
  ''' Centers on the working area of the monitor reported by MyUiScale. Math.Max keeps the top-left
  ''' corner inside it when the form is larger. For example, a 1000x600 form in a 1920x1040 area at
  ''' (0,0) goes to (460,220), and a 2000-wide form gets Left 0.
  ''' </summary>
  Public Sub CenterToActiveScreen()
    Dim WorkingArea As Rectangle = MyUiScale.ActiveMonitor.WorkingArea

    Me.StartPosition = FormStartPosition.Manual
    Me.Location = New Point(Math.Max(WorkingArea.Left, WorkingArea.Left + CInt((WorkingArea.Width - Me.Width) / 2)), Math.Max(WorkingArea.Top, WorkingArea.Top + CInt((WorkingArea.Height - Me.Height) / 2)))
  End Sub

  ''' <summary>
  ''' How many pixels a wanted height exceeds the active working area, never negative. For example,
  ''' 1200 against 1040 gives 160, and 900 gives 0.
  ''' </summary>
  Public Function HeightOverWorkingArea(AltezzaDesiderata As Integer) As Integer
    Return Math.Max(0, AltezzaDesiderata - MyUiScale.ActiveMonitor.WorkingArea.Height)
  End Function

  Private Sub MyForm_Shown(sender As Object, e As EventArgs) Handles Me.Shown
    ' Maximized or minimized forms are left where the system put them.
    If Me.DesignMode OrElse Me.WindowState <> FormWindowState.Normal Then Return

    Dim FormCenter As New Point(Me.Left + CInt(Me.Width / 2), Me.Top + CInt(Me.Height / 2))
    If Not MyUiScale.ActiveMonitor.Bounds.Contains(FormCenter) Then CenterToActiveScreen()
  End Sub

  Private Sub MyForm_Activated(sender As Object, e As EventArgs) Handles Me.Activated
    If Not IsActivated Then
      ' The fitting below only applies on a non-primary monitor and only when the form is at least
      ' 90% of that monitor's working width.
      If Me.ConfigurazioniSoftware IsNot Nothing AndAlso Not Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.Primary Then
        If Me.Width >= Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.WorkingArea.Width * 0.9 Then
          Me.StartPosition = FormStartPosition.Manual
          Me.Top = Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.Bounds.Location.Y + Me.ConfigurazioniSoftware.ActiveScreen.FormOffset.Y
          ' FormOffset.X is taken off both sides and FormOffset.Y off the top, so the form fills
          ' the working area inside those margins. It is then centered horizontally within the
          ' monitor bounds.
          Me.Width = Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.WorkingArea.Width - Me.ConfigurazioniSoftware.ActiveScreen.FormOffset.X * 2
          Me.Height = Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.WorkingArea.Height - Me.ConfigurazioniSoftware.ActiveScreen.FormOffset.Y
          Me.Left = Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.Bounds.Location.X + (Me.ConfigurazioniSoftware.ActiveScreen.ActiveMonitor.Bounds.Width - Me.Width) / 2
        End If
      End If

      ' Runs before backgrounds and highlighting so controls are already at their final positions.
      ApplyToolbarTopOffset()
      MyObjDefinition.SetBackground(Me)

      Dim FirstFocus As Control = Nothing

      ' Walks a fixed depth of nested containers rather than recursing. Text boxes, combo boxes
      ' and partial-search combos get focus highlighting. Deeper levels and other container types
      ' are not visited. The last focused input found is remembered for restoring focus.
      For Each C As Control In Me.Controls
        MyObjDefinition.SetBackground(C)

        ' Tab pages are reached through the tab control's Controls, and their children two panel
        ' levels deep are processed.
        If TypeOf C Is MyTabControl Then
          MyObjDefinition.SetBackground(C)

          For Each Ctrl As Control In CType(C, MyTabControl).Controls

            For Each _C As Control In Ctrl.Controls
              MyObjDefinition.SetBackground(_C)

              If TypeOf _C Is MyPanel Then

                For Each thisControl As Control In CType(_C, MyPanel).Controls
                  MyObjDefinition.SetBackground(thisControl)

                  If TypeOf thisControl Is MyPanel Then

                    For Each _Control As Control In CType(thisControl, MyPanel).Controls
                      MyObjDefinition.SetBackground(_Control)

                      If TypeOf _Control Is MyTextBox OrElse TypeOf _Control Is MyComboBox OrElse TypeOf _Control Is MyComboBoxPartialSearch Then
                        FormHighlighter.SetHighlightOnFocus(_Control, True)

                        If _Control.Focused Then
                          FirstFocus = _Control
                        End If
                      End If
                    Next

                  ElseIf TypeOf thisControl Is MyTextBox OrElse TypeOf thisControl Is MyComboBox OrElse TypeOf thisControl Is MyComboBoxPartialSearch Then
                    FormHighlighter.SetHighlightOnFocus(thisControl, True)

                    If thisControl.Focused Then
                      FirstFocus = thisControl
                    End If
                  End If
                Next

              ElseIf TypeOf _C Is MyTextBox OrElse TypeOf _C Is MyComboBox OrElse TypeOf _C Is MyComboBoxPartialSearch Then
                FormHighlighter.SetHighlightOnFocus(_C, True)

                If _C.Focused Then
                  FirstFocus = _C
                End If
              End If
            Next
          Next

        ElseIf TypeOf C Is MyPanel OrElse TypeOf C Is MyPanelScrollable Then
          Dim thisPanel As Control = C

          ' For a scrollable panel, its first child is treated as the content holder and walked
          ' instead.
          If TypeOf thisPanel Is MyPanelScrollable Then thisPanel = CType(thisPanel, MyPanelScrollable).Controls(0)
          For Each thisControl As Control In thisPanel.Controls
            MyObjDefinition.SetBackground(thisControl)

            If TypeOf thisControl Is MyPanel Then

              For Each _Control As Control In CType(thisControl, MyPanel).Controls
                MyObjDefinition.SetBackground(_Control)

                If TypeOf _Control Is MyPanel Then

                  For Each __Control As Control In CType(_Control, MyPanel).Controls
                    MyObjDefinition.SetBackground(__Control)

                    If TypeOf __Control Is MyTextBox OrElse TypeOf __Control Is MyComboBox OrElse TypeOf __Control Is MyComboBoxPartialSearch Then
                      FormHighlighter.SetHighlightOnFocus(__Control, True)

                      If __Control.Focused Then
                        FirstFocus = __Control
                      End If
                    End If
                  Next

                ElseIf TypeOf _Control Is MyTextBox OrElse TypeOf _Control Is MyComboBox OrElse TypeOf _Control Is MyComboBoxPartialSearch Then
                  FormHighlighter.SetHighlightOnFocus(_Control, True)

                  If _Control.Focused Then
                    FirstFocus = _Control
                  End If
                End If
              Next

            ElseIf TypeOf thisControl Is MyTextBox OrElse TypeOf thisControl Is MyComboBox OrElse TypeOf thisControl Is MyComboBoxPartialSearch Then
              FormHighlighter.SetHighlightOnFocus(thisControl, True)

              If thisControl.Focused Then
                FirstFocus = thisControl
              End If
            End If
          Next

        ElseIf TypeOf C Is MyTextBox OrElse TypeOf C Is MyComboBox OrElse TypeOf C Is MyComboBoxPartialSearch Then
          FormHighlighter.SetHighlightOnFocus(C, True)

          If C.Focused Then
            FirstFocus = C
          End If
        End If
      Next

      ' Focusing the parent first, then the control, brings focus back to the input that held it
      ' while the form was hidden.
      If FirstFocus IsNot Nothing Then
        FirstFocus.Parent.Focus()
        FirstFocus.Focus()
      End If

      IsActivated = True
      ' Only now does the form become visible, after the hidden constructor state.
      Me.Visible = True
    End If
  End Sub
End Class
''' <summary>
''' Focus-highlight settings for MyForm; MyForm's constructor supplies the container.
''' </summary>
Public Class MyHighlighter : Inherits Highlighter

  Public Sub New()
    MyBase.New()

    Me.LicenseKey = "YOUR-DOTNETBAR-LICENSE-KEY"
    Me.FocusHighlightColor = eHighlightColor.Orange
  End Sub
End Class
Public Class MyLabel
  Inherits DevComponents.DotNetBar.Controls.ReflectionLabel

  Property IndiceDescrizione As Integer
  Property PosizioneRiga As Integer
  Property PosizioneColonna As Integer
  Property OriginalFont As Font
  Property IsMultiLine As Boolean

  ''' <summary>
  ''' Resizing scales the standard label font size, and CInt rounds it to a whole point size. For
  ''' example, size 10 with 1.2 gives 12. OriginalFont keeps that scaled font.
  ''' </summary>
  Public Sub New(Optional ByVal Resizing As Double = 1.00)
    MyBase.New()

    Me.IsMultiLine = True
    Me.AutoSize = True
    Me.Text = String.Empty
    Me.Font = New Font(MyObjDefinition.FontStd.Label.Name, CInt(MyObjDefinition.FontStd.Label.Size * Resizing), FontStyle.Regular, GraphicsUnit.Point)
    Me.OriginalFont = Me.Font
    Me.TabStop = False
    Me.BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
    Me.BackgroundStyle.CornerType = DevComponents.DotNetBar.eCornerType.Rounded
    Me.BackgroundStyle.BackColorGradientAngle = 45
    Me.BackgroundStyle.BackColor = Color.FromArgb(232, 238, 246)
    Me.BackgroundStyle.TextColor = Color.FromArgb(30, 64, 175)
    Me.Height = MyObjDefinition.HeightStd.TextBox
    Me.ReflectionEnabled = False
  End Sub
End Class
''' <summary>
''' A text box for numbers: keys are filtered while typing, and the value is clamped and rounded
''' when focus leaves.
''' </summary>
Public Class MyNumericBox
  Inherits MyTextBox

  Property Maximum As Double
  Property Minimum As Double
  Property DecimalPlaces As Integer

  ''' <summary>
  ''' Set by KeyDown and read by KeyPress, which follows it for the same keystroke.
  ''' </summary>
  Private AccettaChar As Boolean

  Public Sub New()
    MyBase.New()

    Me.TextAlign = HorizontalAlignment.Right
  End Sub
  ''' <summary>
  ''' The parameters default to Nothing, which is 0 for Integer, so passing 0 leaves Maximum or
  ''' Minimum unchanged. Width is sized from the digit count of Max plus decimals, with a minimum of
  ''' 40 scaled pixels. For example, Max 9999 and 2 decimals give (4+2)*9 = 54 times the screen
  ''' factor.
  ''' </summary>
  Public Sub Definisci_Limiti(Optional ByVal Max As Integer = Nothing, Optional ByVal Min As Integer = Nothing, Optional ByVal Decimali As Integer = Nothing)
    If Max <> Nothing Then Me.Maximum = Max
    If Min <> Nothing Then Me.Minimum = Min
    Me.DecimalPlaces = Decimali

    Me.Width = CInt((Max.ToString.Length + Decimali) * 9 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
    If Me.Width < CInt(40 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo) Then Me.Width = CInt(40 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
  End Sub

  ''' <summary>
  ''' Only top-row digit keys (codes 48–57), keypad digits (96–105) and Backspace are marked as
  ''' acceptable.
  ''' </summary>
  Private Sub MyNumericBox_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown
    AccettaChar = True

    If e.KeyValue < 48 OrElse 57 < e.KeyValue Then
      If e.KeyValue < 96 OrElse 105 < e.KeyValue Then
        If e.KeyCode <> Keys.Back Then AccettaChar = False
      End If
    End If
  End Sub
  Private Sub MyNumericBox_KeyPress(sender As Object, e As KeyPressEventArgs) Handles Me.KeyPress
    Dim CurrentText As String = Me.Text.ToString

    ' A comma or period is blocked when DecimalPlaces is 0 or a separator is already present.
    ' Otherwise it is turned into the current culture's currency decimal separator.
    Select Case e.KeyChar
      Case ",", "."
        If Me.DecimalPlaces = 0 Then
          e.KeyChar = String.Empty
        Else
          If CurrentText.Contains(",") OrElse CurrentText.Contains(".") Then
            e.KeyChar = String.Empty
          Else
            If Globalization.CultureInfo.CurrentCulture.NumberFormat.CurrencyDecimalSeparator = "," Then
              If e.KeyChar = "." Then e.KeyChar = ","
            Else
              If e.KeyChar = "," Then e.KeyChar = "."
            End If
          End If
        End If
      Case Else
        ' Only digits and Backspace pass: a digit key held with Shift gives its symbol.
        If Not AccettaChar OrElse Not (Char.IsDigit(e.KeyChar) OrElse e.KeyChar = ControlChars.Back) Then
          e.KeyChar = String.Empty
          Return
        End If
    End Select

    ' Once the existing text already exceeds Maximum, further characters are blocked unless text
    ' is selected or the key is Backspace. For example, with Maximum 100, "150" blocks the next
    ' digit, while "99" still accepts one.
    If Me.Text.Length <> 0 AndAlso CStr(e.KeyChar) <> Chr(8) AndAlso Me.SelectionLength = 0 AndAlso IsNumeric(Me.Text) AndAlso Convert.ToDouble(Me.Text) > Me.Maximum Then e.KeyChar = String.Empty
  End Sub
  ''' <summary>
  ''' Empty text is kept. Non-numeric text becomes Minimum, out-of-range values are clamped to
  ''' Maximum or Minimum, and others are rounded to DecimalPlaces. For example, 2.5678 with 2 places
  ''' becomes 2.57.
  ''' </summary>
  Private Sub MyNumericBox_LostFocus(sender As Object, e As EventArgs) Handles Me.LostFocus
    If Me.Text.Length <> 0 Then
      If Not IsNumeric(Me.Text) Then
        Me.Text = Me.Minimum.ToString
      Else
        If Convert.ToDouble(Me.Text) > Me.Maximum Then
          Me.Text = Me.Maximum.ToString
        ElseIf Convert.ToDouble(Me.Text) < Me.Minimum Then
          Me.Text = Me.Minimum.ToString
        Else
          Me.Text = Math.Round(Convert.ToDouble(Me.Text), DecimalPlaces).ToString
        End If
      End If
    End If
  End Sub
End Class
