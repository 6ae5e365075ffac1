' Builds a vButton with the application's standard font, a scaled height, the shared theme and a
' rounded blue flat look, plus an icon chosen from keywords in its caption. The integer position
' and index properties and the text-box reference are only stored here, for callers to use when
' placing buttons or linking them to a text box.
Option Explicit On
Option Strict On
<CLSCompliant(False)>
Public Class MyButton
    Inherits VIBlend.WinForms.Controls.vButton


    ''' <summary>
    ''' Resizing multiplies the standard button height, so 1.5 on a standard height of 30 gives
    ''' CInt(45) = 45.
    ''' </summary>
    Public Sub New(Optional ByVal Resizing As Double = 1)
        MyBase.New()

        Me.AutoSize = True
        Me.Font = MyObjDefinition.FontStd.Button
        Me.Height = CInt(MyObjDefinition.HeightStd.Button * Resizing)
        Me.Cursor = Cursors.Hand
        Me.AutoEllipsis = False
        ' With AutoSize on, TextWrap enabled and ellipsis off, long captions wrap rather than
        ' being cut.
        Me.TextWrap = True

        Me.Theme = MyObjDefinition.vTheme

        ' Modern Style - Rounded corners and blue theme
        Me.RoundedCornersRadius = 10
        Me.BackColor = System.Drawing.Color.FromArgb(59, 130, 246)  ' Modern blue #3B82F6
        Me.ForeColor = System.Drawing.Color.White
        Me.TextImageRelation = System.Windows.Forms.TextImageRelation.ImageBeforeText
        Me.ImageAlign = System.Drawing.ContentAlignment.MiddleCenter
        Me.Padding = New Padding(8, 4, 8, 4)
        Me.TextAlign = System.Drawing.ContentAlignment.MiddleCenter
        
        ' Set modern flat style with custom border
        Me.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FlatAppearance.BorderColor = System.Drawing.Color.FromArgb(147, 197, 253) ' Light blue border
        Me.FlatAppearance.BorderSize = 1
        Me.FlatAppearance.MouseOverBackColor = System.Drawing.Color.FromArgb(37, 99, 235) ' Darker on hover
        Me.FlatAppearance.MouseDownBackColor = System.Drawing.Color.FromArgb(29, 78, 216) ' Darkest on press
        ' Turning off UseVisualStyleBackColor keeps the custom BackColor from being replaced by
        ' the system style.
        Me.UseVisualStyleBackColor = False

        ' The icon is picked from whatever Text holds at this point in construction.
        Me.Image = GetModernButtonIcon

    End Sub

    ''' <summary>
    ''' Matches the trimmed lowercase text by substring against Italian and English keywords in a
    ''' fixed order, so the first matching group wins. For example, "Salva e chiudi" hits "salva"
    ''' before "chiudi" and gets the Information icon. Text with no keyword returns Nothing, which
    ''' leaves the button without an image.
    ''' </summary>
    Private Function GetModernButtonIcon() As System.Drawing.Image
        Dim buttonText = Me.Text.Trim().ToLowerInvariant()

        ' Icone semantiche per i pulsanti più comuni
        If buttonText.Contains("salva") OrElse buttonText.Contains("save") OrElse buttonText.Contains("ok") OrElse buttonText.Contains("conferma") Then
            Return SystemIcons.Information.ToBitmap
        End If

        If buttonText.Contains("annulla") OrElse buttonText.Contains("cancel") OrElse buttonText.Contains("chiudi") Then
            Return SystemIcons.Error.ToBitmap
        End If

        If buttonText.Contains("elimina") OrElse buttonText.Contains("delete") Then
            Return SystemIcons.Warning.ToBitmap
        End If

        If buttonText.Contains("trova") OrElse buttonText.Contains("cerca") OrElse buttonText.Contains("search") Then
            Return SystemIcons.Shield.ToBitmap
        End If

        If buttonText.Contains("scansion") OrElse buttonText.Contains("scan") Then
            Return SystemIcons.Application.ToBitmap
        End If

        If buttonText.Contains("foto") OrElse buttonText.Contains("immagine") Then
            Return SystemIcons.WinLogo.ToBitmap
        End If

        Return Nothing
    End Function


    Public Property IndiceDescrizione As Integer
    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Public Property txtControlReference As MyTextBox

End Class
