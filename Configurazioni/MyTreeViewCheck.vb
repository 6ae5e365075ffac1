''' <summary>
''' TreeView used as a flat check list, with no plus/minus signs, no root lines, no scrolling and a
''' hand cursor. A left click on a node switches its image keys between "OFF" and "ON", so the image
''' key is the node's checked state. MyTreeViewNodeCheck nodes start at "OFF". Without an ImageList,
''' clicks change nothing.
''' </summary>
Public Class MyTreeViewCheck
    Inherits TreeView

    Private _PosizioneRiga As Integer
    Private _PosizioneColonna As Integer
    Private _DataField As String
    Private _MaxVisibleNodes As Integer

    Public Sub New()
        Me.AutoSize = False
        Me.Font = FontStd.TreeView
        Me.BorderStyle = BorderStyle.Fixed3D
        Me.ShowPlusMinus = False
        Me.ShowRootLines = False
        Me.Scrollable = False
        Me.Cursor = Cursors.Hand
    End Sub

    Public Property PosizioneRiga() As Integer
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Integer)
            _PosizioneRiga = Value
        End Set
    End Property
    Public Property PosizioneColonna() As Integer
        Get
            Return _PosizioneColonna
        End Get
        Set(ByVal Value As Integer)
            _PosizioneColonna = Value
        End Set
    End Property
    Public Property DataField() As String
        Get
            Return _DataField
        End Get
        Set(ByVal Value As String)
            _DataField = Value
        End Set
    End Property
    Public Property MaxVisibleNodes() As Integer
        Get
            Return _MaxVisibleNodes
        End Get
        Set(ByVal Value As Integer)
            _MaxVisibleNodes = Value
        End Set
    End Property

    Private Sub MyTreeViewCheck_NodeMouseClick(ByVal sender As Object, ByVal e As System.Windows.Forms.TreeNodeMouseClickEventArgs) Handles Me.NodeMouseClick

        If Not ImageList Is Nothing Then
            If e.Button = System.Windows.Forms.MouseButtons.Left Then
                With e.Node
                    ' Nodes with any other image key are left as they are.
                    If .ImageKey = "OFF" Then
                        .ImageKey = "ON"
                        ' SelectedImageKey follows ImageKey so the picture does not change when
                        ' the node becomes selected.
                        .SelectedImageKey = "ON"
                    ElseIf .ImageKey = "ON" Then
                        .ImageKey = "OFF"
                        .SelectedImageKey = "OFF"
                    End If
                End With
            End If
        End If

    End Sub

End Class
