Imports Telerik.WinControls.UI

''' <summary>
''' Pannello generico
''' </summary>
Public Class MyPanel

    Inherits Telerik.WinControls.UI.RadGroupBox

    ''' <summary>
    ''' Crea il controllo di tipo Pannello 
    ''' </summary>
    Public Sub New()
        Me.Font = MyObjDefinition.FontStd.Panel
        Me.Cursor = Cursors.Default
        Me.BackColor = Color.FromArgb(249, 251, 255)

        ' The border and header settings below apply to the group box element, which is then set
        ' to Hidden.
        With Me.GroupBoxElement
            '##### Content Area Bg #####
            .Content.BackColor = Color.FromArgb(255, 255, 255)

            '##### Border #####
            .Content.Border.ForeColor = Color.FromArgb(148, 163, 184)
            .Content.Border.Width = 1.0F
            .Content.Border.Visibility = Telerik.WinControls.ElementVisibility.Visible

            '##### Visibility #####
            .Visibility = Telerik.WinControls.ElementVisibility.Hidden

            '#### To avoid switch from Office2007Silver theme to .NET 4.x
            .BorderBoxStyle = Telerik.WinControls.BorderBoxStyle.SingleBorder

            '##### Header #####
            .HeaderTextAlignment = ContentAlignment.TopLeft
            .Shape = New Telerik.WinControls.RoundRectShape(14)
        End With

        ' Starts at zero size; the caller must size the panel.
        Me.Width = 0
        Me.Height = 0

        Me.Tag = "WITHBORDER"
    End Sub

    Private _PosizioneRiga As Int32
    ''' <summary>
    ''' Proprieta' che facilita il riposizionamento dei pannelli in base al numero della riga su cui vengono aggiunti
    ''' </summary>
    ''' <value></value>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Property PosizioneRiga() As Int32
        Get
            Return _PosizioneRiga
        End Get
        Set(ByVal Value As Int32)
            _PosizioneRiga = Value
        End Set
    End Property

    ''' <summary>
    ''' The focus move only happens when the direct parent is a MyForm. Only the form's top-level
    ''' controls are searched, in Controls order, and the first Button gets focus. With no Button,
    ''' focus does not move.
    ''' </summary>
    Private Sub MyPanel_Scroll(ByVal sender As Object, ByVal e As ScrollEventArgs) Handles MyBase.Scroll
        'La sequente sequenza di codice serve per, qualora l'utente abbia premuto la rotella del mouse o trascinato la scrollbar, per DIFETTO gira il focus sul primo oggetto SELEZIONABILE
        'presente sulla Tab,infatti qualora fosse presente un TextBox, quando si esce premendo il sequente tasto ESC (oppure ENTER su una riga di Griglia) Viene richiamato il metodo "EscapeKey"
        'che per DIFETTO ripristina il dato precedente, prima di eventuali modifiche, la sequente sequenza di codice impedisce questo comportamento
        If TypeOf MyBase.Parent Is MyForm Then
            Dim FORM As MyForm = CType(MyBase.Parent, MyForm)
            For Each CONTROLLO As Control In FORM.Controls
                If TypeOf CONTROLLO Is Button Then
                    CType(CONTROLLO, Button).Focus()
                    Exit For
                End If
            Next CONTROLLO
        End If
    End Sub

    Private Sub MyPanel_MouseWheel(ByVal sender As Object, ByVal e As MouseEventArgs) Handles Me.MouseWheel
        ' Wheel scrolling goes through the same focus logic. Passing Nothing is fine, because the
        ' handler reads neither argument.
        MyPanel_Scroll(Nothing, Nothing)
    End Sub

End Class
