''' <summary>
''' Toolbar that carries a label showing a clock. A timer refreshes the label every tick. The label
''' keeps any text placed before the "   -" separator as a prefix.
''' </summary>
Public Class MyToolBar
    Inherits System.Windows.Forms.ToolBar

    Public ReadOnly ToolTip As New MyLabel(1)
    Private ReadOnly Timer1 As New Timer()

    Public Sub New()

        Me.Font = MyObjDefinition.FontStd.Menu
        Me.Cursor = Cursors.Hand
        Me.BackColor = Color.GhostWhite

        'Timer per la gestione del toopTip
        AddHandler Timer1.Tick, AddressOf Timer1_Tick
        ' Released with the bar, so the clock stops once its window is closed.
        AddHandler Me.Disposed, Sub() Timer1.Dispose()
        ' The tick handler reads the label back through the timer's Tag, not through the field.
        Timer1.Tag = ToolTip
        Timer1.Start()

        'Semplicemente per calcolare l'altezza del toolTip, visto che *NON* e' configurabile nei parametri (proprieta')
        With ToolTip
            .Font = New System.Drawing.Font("Trebuchet MS", 12, FontStyle.Bold, GraphicsUnit.Point)
            ' Sample of the longest expected content, used only for measuring. The ten digits
            ' reserve room for a prefix before the separator.
            .Text = "1234567890" & StrDup(3, " ") & "-" & StrDup(3, " ") & Date.Now.ToShortDateString() & StrDup(3, " ") & String.Format("{0:HH:mm:ss}", Now)
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Center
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
            ' Width is the measured text width plus a margin of 20 scaled pixels. For example, a
            ' factor of 1.5 adds 30 pixels.
            .Width = LabelAppoggio.Width + (20 * MyObjDefinition.MyGlobalScreen_Width_FattoreMoltiplicativo)
        End With
        FormAppoggio.Controls.Remove(LabelAppoggio)        'Tolgo la label al Form (serviva solo per il calcolo dell'altezza della label Codice)
        LabelAppoggio.Dispose()
        FormAppoggio.Dispose()

        ' Cleared after measuring, so the label is empty until the first tick writes the date and
        ' time.
        ToolTip.Text = String.Empty
        Me.Controls.Add(ToolTip)    'Lo metto sulla form, perche' sino a quando non e' sulla form non e' scorrevole
    End Sub

    Private Sub Timer1_Tick(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim ToolTip As MyLabel = CType(CType(sender, Timer).Tag, MyLabel)
            ' A prefix is kept only when the separator is found after position 0. Otherwise the
            ' whole text is cleared.
            Dim I As Integer = ToolTip.Text.IndexOf(StrDup(3, " ") & "-")
            If I > 0 Then
                ToolTip.Text = ToolTip.Text.Substring(0, I) & StrDup(3, " ") & "-" & StrDup(3, " ")
            Else
                ToolTip.Text = String.Empty
            End If
            ' Date and time are written only while the label has a parent. Without one, the label
            ' shows only the prefix, or nothing.
            If ToolTip.Parent IsNot Nothing Then
                ToolTip.Text &= Date.Now.ToShortDateString() & StrDup(3, " ") & String.Format("{0:HH:mm:ss}", Now)
            End If
            ToolTip = Nothing
        Catch ex As Exception
            Timer1.Stop()
            Timer1.Dispose()
        End Try
    End Sub

End Class
