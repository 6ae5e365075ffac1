' A VIBlend radio button that sizes itself to its text, uses the standard radio font and the
' shared theme, and draws its check mark in the shared checked color. The description index and
' position properties are stored for callers only.
Option Strict On
Option Explicit On
Imports VIBlend.WinForms.Controls

<System.CLSCompliant(False)> Public Class MyRadioButton
    Inherits vRadioButton


    '**********************************
    'PROPRIETA' PER IL DOWNLOAD
    '**********************************
    Private _IndiceDescrizione As Integer
    Public Property IndiceDescrizione() As Integer
        Get
            Return _IndiceDescrizione
        End Get
        Set(ByVal Value As Integer)
            _IndiceDescrizione = Value
        End Set
    End Property

    Private _PosizioneRiga As Integer
    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal i As Integer)
            _PosizioneRiga = i
        End Set
    End Property

    Private _PosizioneColonna As Integer
    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property

    '**********************************
    '**********************************

    Public Sub New()
        MyBase.New()
        AutoSize = True
        Font = MyObjDefinition.FontStd.RadioButton
        TextAlign = ContentAlignment.TopLeft
        Cursor = Cursors.Hand

        Theme = MyObjDefinition.vTheme
        ' The theme's own mark colors are turned off so that the CheckMarkColor assigned next
        ' takes effect.
        UseThemeCheckMarkColors = False
        CheckMarkColor = MyObjDefinition.CheckedStandardColor

    End Sub

End Class
