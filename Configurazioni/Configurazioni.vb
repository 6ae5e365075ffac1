' Groups the program's fixed settings into small read-only classes reached through one
' ConstantsClass instance: application and site strings, integer message and description codes,
' function-key bindings and screen scaling factors. ConstantsClass builds each section object once
' in its field initializers, and its properties hand back those same objects. Only ScreenClass
' holds writable state, and its monitor lives in MyUiScale rather than in the class itself. The
' file also declares a layout enum nested in Enums and GenericListClass, a plain holder of an ID,
' a key and a description.
#Region "References"

Imports Utility


#End Region

#Region "Constants"

Public Class ConstantsClass

    ''' <summary>
    ''' Each ConstantsClass instance creates its own section objects when constructed, and the
    ''' ReadOnly fields make every getter below return those same objects. A FormOffset written
    ''' through one ConstantsClass is not seen through a different instance.
    ''' </summary>
    Private ReadOnly _Application As New ApplicationClass
    Private ReadOnly _Site As New SiteClass
    Private ReadOnly _Messages As New MessagesClass
    Private ReadOnly _Key As New KeyClass
    Private ReadOnly _StandardDescriptions As New StandardDescriptionsClass
    Private ReadOnly _Screen As New ScreenClass

    Public ReadOnly Property Application() As ApplicationClass
        Get
            Return _Application
        End Get
    End Property

    Public ReadOnly Property Site() As SiteClass
        Get
            Return _Site
        End Get
    End Property

    Public ReadOnly Property Messages() As MessagesClass
        Get
            Return _Messages
        End Get
    End Property

    Public ReadOnly Property Key() As KeyClass
        Get
            Return _Key
        End Get
    End Property

    Public ReadOnly Property StandardDescriptions() As StandardDescriptionsClass
        Get
            Return _StandardDescriptions
        End Get
    End Property

    Public ReadOnly Property Screen() As ScreenClass
        Get
            Return _Screen
        End Get
    End Property

End Class

''' <summary>
''' Every member returns a literal, so these values need no instance state and cannot change at run
''' time.
''' </summary>
Public Class ApplicationClass

    Public ReadOnly Property GiorniValiditaTrial() As Integer
        Get
            Return 30
        End Get
    End Property

    Public ReadOnly Property NomeSoftware() As String
        Get
            Return "flin4cell"
        End Get
    End Property

    Public ReadOnly Property Versione() As String
        Get
            Return "2006-2027"
        End Get
    End Property

    Public ReadOnly Property Release() As String
        Get
            Return "13.2"
        End Get
    End Property

End Class

Public Class SiteClass

    Public ReadOnly Property WebUrl() As String
        Get
            Return "www.quasavan.com"
        End Get
    End Property

    Public ReadOnly Property WebSupport() As String
        Get
            Return "support@quasavan.com"
        End Get
    End Property

    Public ReadOnly Property ArchiviPath() As String
        Get
            Return "flin4cell"
        End Get
    End Property

End Class

Public Class ScreenClass
    ''' <summary>
    ''' Auto-property that starts at Point (0, 0); unlike the other settings it is writable and
    ''' stored per ScreenClass instance.
    ''' </summary>
    Public Property FormOffset As New System.Drawing.Point
    ''' <summary>
    ''' Keeps no monitor of its own: both accessors forward to MyUiScale.ActiveMonitor, so the value
    ''' seen here is whatever MyUiScale currently holds.
    ''' </summary>
    Public Property ActiveMonitor As System.Windows.Forms.Screen
        Get
            Return MyUiScale.ActiveMonitor
        End Get
        Set(value As System.Windows.Forms.Screen)
            MyUiScale.ActiveMonitor = value
        End Set
    End Property
    ''' <summary>
    ''' Scales against a 1024-pixel reference width, reading the monitor again on each call: a
    ''' 1920-pixel-wide monitor gives 1920 / 1024 = 1.875. VB's / operator yields a Double, so the
    ''' fraction is kept. If ActiveMonitor is Nothing, the Bounds access throws.
    ''' </summary>
    Public ReadOnly Property Width_FattoreMoltiplicativo As Double
        Get
            Return ActiveMonitor.Bounds.Width / 1024
        End Get
    End Property
    ''' <summary>
    ''' Same scheme against a 768-pixel reference height: a 1080-pixel-tall monitor gives 1080 / 768
    ''' = 1.40625, so the two factors differ whenever the monitor is not 4:3.
    ''' </summary>
    Public ReadOnly Property Height_FattoreMoltiplicativo As Double
        Get
            Return ActiveMonitor.Bounds.Height / 768
        End Get
    End Property
End Class

''' <summary>
''' Members return bare integers, not text; the numbers are fixed literals with no ordering between
''' them (101, 110, 102).
''' </summary>
Public Class MessagesClass

    Public ReadOnly Property Attenzione() As Integer
        Get
            Return 101
        End Get
    End Property

    Public ReadOnly Property EliminaRigaGrid() As Integer
        Get
            Return 110
        End Get
    End Property

    Public ReadOnly Property Connessione() As Integer
        Get
            Return 102
        End Get
    End Property

End Class

''' <summary>
''' Follows the MessagesClass pattern: each entry is only a fixed integer. Related actions are not
''' numbered together; Nuovo through Trova run 30 to 34, while Primo through Ultimo run 741 to 744.
''' </summary>
Public Class StandardDescriptionsClass

    Public ReadOnly Property Versione() As Integer
        Get
            Return 1
        End Get
    End Property

    Public ReadOnly Property OK() As Integer
        Get
            Return 49
        End Get
    End Property

    Public ReadOnly Property Annulla() As Integer
        Get
            Return 50
        End Get
    End Property

    Public ReadOnly Property Help() As Integer
        Get
            Return 3
        End Get
    End Property

    Public ReadOnly Property Nuovo() As Integer
        Get
            Return 30
        End Get
    End Property

    Public ReadOnly Property Clona() As Integer
        Get
            Return 756
        End Get
    End Property

    Public ReadOnly Property Salva() As Integer
        Get
            Return 31
        End Get
    End Property

    Public ReadOnly Property Abbandona() As Integer
        Get
            Return 32
        End Get
    End Property

    Public ReadOnly Property Elimina() As Integer
        Get
            Return 33
        End Get
    End Property

    Public ReadOnly Property Elaborazione() As Integer
        Get
            Return 793
        End Get
    End Property

    Public ReadOnly Property Trova() As Integer
        Get
            Return 34
        End Get
    End Property

    Public ReadOnly Property Primo() As Integer
        Get
            Return 741
        End Get
    End Property

    Public ReadOnly Property Precedente() As Integer
        Get
            Return 742
        End Get
    End Property

    Public ReadOnly Property Successivo() As Integer
        Get
            Return 743
        End Get
    End Property

    Public ReadOnly Property Ultimo() As Integer
        Get
            Return 744
        End Get
    End Property

    Public ReadOnly Property Filtra() As Integer
        Get
            Return 805
        End Get
    End Property

    Public ReadOnly Property ExportExcelForm() As Integer
        Get
            Return 757
        End Get
    End Property

End Class

''' <summary>
''' Binds actions to function keys. The members are not in key order (Salva is F5, Clona is F6), and
''' F2, F7 and F10 are returned by no member here.
''' </summary>
Public Class KeyClass

    Public ReadOnly Property Help() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F1
        End Get
    End Property

    Public ReadOnly Property Ricerca() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F3
        End Get
    End Property

    Public ReadOnly Property Nuovo() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F4
        End Get
    End Property

    Public ReadOnly Property Clona() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F6
        End Get
    End Property

    Public ReadOnly Property Salva() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F5
        End Get
    End Property

    Public ReadOnly Property Abbandona() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F8
        End Get
    End Property

    Public ReadOnly Property Elimina() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F9
        End Get
    End Property

    Public ReadOnly Property PreviousItem() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F11
        End Get
    End Property

    Public ReadOnly Property NextItem() As System.Windows.Forms.Keys
        Get
            Return System.Windows.Forms.Keys.F12
        End Get
    End Property

End Class

#End Region

#Region "Enums"

Public Class Enums

    ''' <summary>
    ''' Nested in Enums, so callers write Enums.GestioneArchiviLayout. Values 0 to 9 are consecutive
    ''' and ModificaRapida jumps to 99; code that stores these as integers depends on these explicit
    ''' numbers.
    ''' </summary>
    Enum GestioneArchiviLayout
        RicercaSinistra = 0
        RicercaSopra = 1
        RicercaDestra = 2
        RicercaSotto = 3
        RicercaSeparata = 4
        CurrentRecord = 5
        CurrentRecordMulti = 6
        CurrentRecordStorico = 7
        SearchPanel = 8
        SearchPanelStorico = 9
        ModificaRapida = 99
    End Enum

End Class

#End Region

#Region "Classi"

Public Class GenericListClass

    Private _ID As Integer

    Public Property ID() As Integer
        Get
            Return _ID
        End Get
        Set(ByVal Value As Integer)
            ' The guard only skips rewriting an equal value and raises no event, so the field ends
            ' up as with a plain assignment.
            If Value <> _ID Then
                _ID = Value
            End If
        End Set
    End Property

    Private _Key As String

    Public Property Key() As String
        Get
            Return _Key
        End Get
        Set(ByVal Value As String)
            ' For strings, <> uses VB's string comparison under the project's Option Compare
            ' setting, and the write is skipped whenever the two values compare equal.
            If Value <> _Key Then
                _Key = Value
            End If
        End Set
    End Property

    Private _Descrizione As String

    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(ByVal Value As String)
            If Value <> _Descrizione Then
                _Descrizione = Value
            End If
        End Set
    End Property

End Class

#End Region
