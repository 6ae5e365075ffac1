' A month calendar with the standard calendar font, a hand cursor, weeks starting on Monday, and a
' row position stored for callers.
Option Strict On
Option Explicit On

Public Class MyMonthCalendar
    Inherits MonthCalendar

    Private _PosizioneRiga As Integer
    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal i As Integer)
            _PosizioneRiga = i
        End Set
    End Property


    Public Sub New()
        MyBase.New()
        Font = MyObjDefinition.FontStd.MonthCalendar
        Cursor = Cursors.Hand
        FirstDayOfWeek = System.Windows.Forms.Day.Monday
    End Sub

End Class
