' Builds a top-docked command bar that has two strips in one row. The general strip is shown from
' the start. The navigation strip stays hidden until CreateMovingButtons fills it with first,
' previous, next, last and find buttons. A label inside the bar is sized once in the constructor
' and acts as a clock: a timer that holds the label in its Tag rewrites the date and time after a
' fixed separator on each tick. ApplyMetrics sets the bar height and is public, so it can be run
' again.
Imports Telerik.WinControls
Imports Telerik.WinControls.UI
Imports DevComponents.DotNetBar.Controls
Imports DevComponents.DotNetBar

Public Class MyBubbleBar
    Inherits RadCommandBar

    Public ReadOnly MenuBarTab As New CommandBarStripElement
    Public ReadOnly MenuBarMuoviTab As New CommandBarStripElement
    Public ReadOnly tlbBtnPrimo As New CommandBarButton
    Public ReadOnly tlbBtnPrecedente As New CommandBarButton
    Public ReadOnly tlbBtnSuccessivo As New CommandBarButton
    Public ReadOnly tlbBtnUltimo As New CommandBarButton
    Public ReadOnly tlbBtnTrova As New CommandBarButton
    Public ReadOnly ToolTip As New MyLabel(1)
    Private ReadOnly Timer1 As New Timer()

    ''' <summary>
    ''' Size of the clock label as measured at the end of the constructor.
    ''' </summary>
    Public OriginalWidth As Int32
    Public OriginalHeight As Int32
    Private Const ButtonChromeHeight As Int32 = 8

    Public Sub New()

        ' The bar height is set before any styling or strips are added.
        ApplyMetrics()

        Me.Font = MyObjDefinition.FontStd.Form
        Me.Cursor = Cursors.Hand
        Me.BackColor = Color.FromArgb(248, 250, 252)
        Me.ForeColor = Color.FromArgb(15, 23, 42)

        With MenuBarTab
            .Font = Me.Font
            'Hide Overflow Button 
            .OverflowButton.Visibility = Telerik.WinControls.ElementVisibility.Hidden

            'Can NOT Move CommandBarStripElement in RadCommandBar
            .AllowDrag = False

            .BackColor = Color.FromArgb(248, 250, 252)
            .BorderColor = Color.FromArgb(191, 219, 254)
        End With

        ' Both strips share this single row, so the navigation strip sits beside the general one
        ' once it becomes visible.
        Dim RowElement1 As New CommandBarRowElement
        Me.Rows.Add(RowElement1)
        RowElement1.Strips.Add(MenuBarTab)

        ' Stays hidden until CreateMovingButtons fills and shows it.
        MenuBarMuoviTab.Visibility = Telerik.WinControls.ElementVisibility.Hidden
        RowElement1.Strips.Add(MenuBarMuoviTab)

        Me.Dock = DockStyle.Top

        'Timer per la gestione del toopTip
        AddHandler Timer1.Tick, AddressOf Timer1_Tick
        ' Released with the bar, so the clock stops once its window is closed.
        AddHandler Me.Disposed, Sub() Timer1.Dispose()
        ' The label goes in the Tag so the tick handler reaches it through the sender rather than
        ' through the field.
        Timer1.Tag = ToolTip
        ' No Interval is set, so the timer ticks at its default rate.
        Timer1.Start()

        'Semplicemente per calcolare l'altezza del toolTip, visto che *NON* e' configurabile nei parametri (proprieta')
        With ToolTip
            .Font = New System.Drawing.Font("Trebuchet MS", 12, FontStyle.Bold, GraphicsUnit.Point)
            ' Sample of the widest expected content: a ten-character code, the separator "   -
            ' ", the short date and the time. It is used only to measure the width.
            .Text = "1234567890" & StrDup(3, " ") & "-" & StrDup(3, " ") & Date.Now.ToShortDateString() & StrDup(3, " ") & String.Format("{0:HH:mm:ss}", Now)

            .BackgroundStyle.TextAlignment = eStyleTextAlignment.Center

            .BackgroundStyle.PaddingTop = 8
            .BackgroundStyle.BackColor = Color.FromArgb(224, 242, 254)
            .BackgroundStyle.BorderColor = Color.FromArgb(125, 211, 252)
        End With

        'Necessaria per l'altezza della Label codice
        Dim FormAppoggio = New MyForm
        Dim LabelAppoggio = New Label
        FormAppoggio.Controls.Add(LabelAppoggio)         'Aggiungo la label as una form
        With LabelAppoggio
            .AutoSize = True
            .Font = ToolTip.Font
            .Text = ToolTip.Text
        End With
        With ToolTip
            .AutoSize = False
            ' Width is the measured text plus 15 pixels times the width factor, e.g. a measured
            ' 300 with factor 1 gives 315.
            .Width = LabelAppoggio.Width + (15 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
            .Height = MyObjDefinition.HeightStd.BubbleBar 'Altezza della toolbar
        End With
        FormAppoggio.Controls.Remove(LabelAppoggio)        'Tolgo la label al Form (serviva solo per il calcolo dell'altezza della label Codice)
        LabelAppoggio.Dispose()
        FormAppoggio.Dispose()

        ' The sample is cleared, so the first tick starts from an empty label.
        ToolTip.Text = String.Empty
        Me.Controls.Add(ToolTip)    'Lo metto sulla form, perche' sino a quando non e' sulla form non e' scorrevole

        OriginalWidth = ToolTip.Width
        OriginalHeight = ToolTip.Height
    End Sub

    Public Sub ApplyMetrics()
        ' Configured height, floored at 1, plus the 8-pixel chrome: 24 gives 32, and 0 or a
        ' negative value gives 9. A MaximumSize width of 0 leaves the width unbounded while
        ' capping the height at the same value.
        Dim effectiveHeight = Math.Max(1, MyObjDefinition.HeightStd.BubbleBar) + ButtonChromeHeight

        Me.MaximumSize = New Drawing.Size(0, effectiveHeight)
        Me.Height = effectiveHeight
    End Sub

    Private Sub Timer1_Tick(sender As Object, e As EventArgs)
        Try
            Dim ToolTip As MyLabel = CType(CType(sender, Timer).Tag, MyLabel)
            ' Everything before the separator is a caller-written prefix that is kept across
            ' ticks.
            Dim I As Int32 = ToolTip.Text.IndexOf(StrDup(3, " ") & "-")
            ' An index of 0 or -1 (text starting with the separator, or lacking it) drops the
            ' whole text. For example, "ABC   -   <old time>" becomes "ABC   -   " and then gets
            ' the current date and time.
            If I > 0 Then
                ToolTip.Text = ToolTip.Text.Substring(0, I) & StrDup(3, " ") & "-" & StrDup(3, " ")
            Else
                ToolTip.Text = String.Empty
            End If
            ' Date and time are appended only while the label has a parent, so text with no prefix
            ' ends up as just the date and time.
            If ToolTip.Parent IsNot Nothing Then
                ToolTip.Text &= Date.Now.ToShortDateString() & StrDup(3, " ") & String.Format("{0:HH:mm:ss}", Now)
            End If
            ToolTip = Nothing
        Catch ex As Exception
            Timer1.Stop()
            Timer1.Dispose()
        End Try
    End Sub

    Public Sub CreateMovingButtons(ConfigurazioniSoftware As ConfigurazioniSoftware)
        With MenuBarMuoviTab
            .Font = Me.Font
            'Hide Overflow Button 
            .OverflowButton.Visibility = Telerik.WinControls.ElementVisibility.Hidden

            'Can NOT Move CommandBarStripElement in RadCommandBar
            .AllowDrag = False
        End With
        ' Every button follows the same steps: the tooltip comes from the localized description,
        ' and an image is set only when one is found, so an existing image is otherwise kept.
        Dim img As Image = ConfigurazioniSoftware.GetToolbarImage("PRIMO")
        tlbBtnPrimo.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Primo)
        If Not img Is Nothing Then tlbBtnPrimo.Image = img

        ' The Contains check lets the method run again without duplicating buttons, while still
        ' refreshing tooltips and images.
        If Not MenuBarMuoviTab.Items.Contains(tlbBtnPrimo) Then
            MenuBarMuoviTab.Items.Add(tlbBtnPrimo)
        End If
        img = ConfigurazioniSoftware.GetToolbarImage("PRECEDENTE")
        tlbBtnPrecedente.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Precedente)
        If Not img Is Nothing Then tlbBtnPrecedente.Image = img

        If Not MenuBarMuoviTab.Items.Contains(tlbBtnPrecedente) Then
            MenuBarMuoviTab.Items.Add(tlbBtnPrecedente)
        End If
        img = ConfigurazioniSoftware.GetToolbarImage("SUCCESSIVO")
        tlbBtnSuccessivo.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Successivo)
        If Not img Is Nothing Then tlbBtnSuccessivo.Image = img

        If Not MenuBarMuoviTab.Items.Contains(tlbBtnSuccessivo) Then
            MenuBarMuoviTab.Items.Add(tlbBtnSuccessivo)
        End If
        img = ConfigurazioniSoftware.GetToolbarImage("ULTIMO")
        tlbBtnUltimo.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Ultimo)
        If Not img Is Nothing Then tlbBtnUltimo.Image = img

        If Not MenuBarMuoviTab.Items.Contains(tlbBtnUltimo) Then
            MenuBarMuoviTab.Items.Add(tlbBtnUltimo)
        End If
        img = ConfigurazioniSoftware.GetToolbarImage("TROVA")
        ' The find tooltip also shows the search key's name in parentheses.
        tlbBtnTrova.ToolTipText = ConfigurazioniSoftware.DescrizioniInLingua(ConfigurazioniSoftware.Constants.StandardDescriptions.Trova) & " (" & ConfigurazioniSoftware.Constants.Key.Ricerca.ToString() & ")"
        If Not img Is Nothing Then tlbBtnTrova.Image = img

        If Not MenuBarMuoviTab.Items.Contains(tlbBtnTrova) Then
            MenuBarMuoviTab.Items.Add(tlbBtnTrova)
        End If

        ' The strip is shown only after all five buttons are in place.
        MenuBarMuoviTab.Visibility = Telerik.WinControls.ElementVisibility.Visible
    End Sub
End Class
