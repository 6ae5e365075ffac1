' Holds the settings of one catalogue, which Cataloghi fills from and saves to its DataTable
' columns. Every field starts with a usable default, so objects built from rows with empty cells,
' or returned for an unknown code, still carry sensible values.
Imports FunzioniComuni

Public Class CatalogoClass
    Public Sub New()

    End Sub

    ''' <summary>
    ''' Strings default to empty rather than Nothing, so Save writes an empty string instead of a
    ''' null cell.
    ''' </summary>
    Private _Codice As String = String.Empty
    Public Property Codice() As String
        Get
            Return _Codice
        End Get
        Set(value As String)
            _Codice = value
        End Set
    End Property

    Private _Descrizione As String = String.Empty
    Public Property Descrizione() As String
        Get
            Return _Descrizione
        End Get
        Set(value As String)
            _Descrizione = value
        End Set
    End Property

    ''' <summary>
    ''' HasFoto is read back only by Cataloghi.GetCatalogo; objects from Cataloghi.Load leave it
    ''' False.
    ''' </summary>
    Private _HasFoto As Boolean
    Public Property HasFoto() As Boolean
        Get
            Return _HasFoto
        End Get
        Set(value As Boolean)
            _HasFoto = value
        End Set
    End Property

    Private _LastSort As String = String.Empty
    Public Property LastSort() As String
        Get
            Return _LastSort
        End Get
        Set(value As String)
            _LastSort = value
        End Set
    End Property

    ''' <summary>
    ''' This layout applies when the stored LastLayout cell is empty, or when the object comes from
    ''' Cataloghi.Load, which does not read that column.
    ''' </summary>
    Private _LastLayout As Enums.GestioneArchiviLayout = Enums.GestioneArchiviLayout.RicercaSinistra
    Public Property LastLayout() As Enums.GestioneArchiviLayout
        Get
            Return _LastLayout
        End Get
        Set(value As Enums.GestioneArchiviLayout)
            _LastLayout = value
        End Set
    End Property

    Private _Sfondo As String = String.Empty
    Public Property Sfondo() As String
        Get
            Return _Sfondo
        End Get
        Set(value As String)
            _Sfondo = value
        End Set
    End Property

    Private _ExcelSaltoPagina As Integer
    Public Property ExcelSaltoPagina() As Integer
        Get
            Return _ExcelSaltoPagina
        End Get
        Set(value As Integer)
            _ExcelSaltoPagina = value
        End Set
    End Property

    Private _ShowID As Boolean
    Public Property ShowID() As Boolean
        Get
            Return _ShowID
        End Get
        Set(value As Boolean)
            _ShowID = value
        End Set
    End Property

    ''' <summary>
    ''' Starts as an empty list so callers can add to it without a null check. The getter hands out
    ''' this same list instance, so changes made through it affect this object, and the setter
    ''' replaces the instance.
    ''' </summary>
    Private _RicercaCampiNotVisible As New List(Of Integer)
    Public Property RicercaCampiNotVisible() As List(Of Integer)
        Get
            Return _RicercaCampiNotVisible
        End Get
        Set(value As List(Of Integer))
            _RicercaCampiNotVisible = value
        End Set
    End Property

    ''' <summary>
    ''' Defaults to 100 when no stored value exists.
    ''' </summary>
    Private _RicercaFotoPerc As Integer = 100
    Public Property RicercaFotoPerc() As Integer
        Get
            Return _RicercaFotoPerc
        End Get
        Set(value As Integer)
            _RicercaFotoPerc = value
        End Set
    End Property

    ''' <summary>
    ''' Combines code and description for display; for example, Codice "A01" and Descrizione
    ''' "Scarpe" give "A01 - Scarpe". An empty description still leaves the trailing " - ".
    ''' </summary>
    Public ReadOnly Property DescrizioneCompleta() As String
        Get
            Return String.Format("{0} - {1}", Codice, Descrizione)
        End Get
    End Property
End Class
