''' <summary>
''' Permette di controllare l'abilitazione dei filtri di ricerca
''' </summary>
Public Class MyCheck_Filtro : Inherits Configurazioni.MyCheckBox

    Private _ObjCollegato As Object
    Private _ObjTipoRicerca As Ricerca.MyCombo_TipoRicerca

    Public Property ObjCollegato() As Object
        Get
            Return _ObjCollegato
        End Get
        Set(ByVal value As Object)
            _ObjCollegato = value
        End Set
    End Property


    Public Property ObjTipoRicerca() As Ricerca.MyCombo_TipoRicerca
        Get
            Return _ObjTipoRicerca
        End Get
        Set(ByVal value As Ricerca.MyCombo_TipoRicerca)
            _ObjTipoRicerca = value
        End Set
    End Property

    ''' <summary>
    ''' Tag selects which linked controls respond and must be set, because Tag.ToString is called on
    ''' it directly; a value other than "CHECK", "COMBO", "GRID-COMBO", "TESTO" or "DATA" matches no
    ''' case, so the change has no effect.
    ''' </summary>
    Private Sub MyCheck_Filtro_CheckStateChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.CheckStateChanged

        Select Case Me.Tag.ToString
            Case "CHECK"
                If Me.Checked = True Then
                    ' For "CHECK", ObjCollegato must be a Configurazioni.MyCheckBox, and it is
                    ' enabled or disabled along with this box.
                    DirectCast(ObjCollegato, Configurazioni.MyCheckBox).Enabled = True
                Else
                    DirectCast(ObjCollegato, Configurazioni.MyCheckBox).Enabled = False
                End If

            Case "COMBO", "GRID-COMBO"
                If Me.Checked = True Then
                    ObjTipoRicerca.Enabled = True
                    ' Moving the index to -1 and then to 0 makes MyCombo_TipoRicerca raise
                    ' SelectedValueChanged even if index 0 was already selected, so its handler
                    ' shows the input for the first search mode again.
                    ObjTipoRicerca.SelectedIndex = -1
                    ObjTipoRicerca.SelectedIndex = 0
                Else
                    ' ObjCollegato is used late-bound here, so for combo tags it must expose
                    ' Enabled and SelectedIndex.
                    ObjCollegato.Enabled = False
                    If ObjTipoRicerca.ObjTextBox IsNot Nothing Then
                        ObjTipoRicerca.ObjTextBox.Enabled = False
                        ObjTipoRicerca.ObjTextBox.Text = String.Empty
                    End If
                    ObjCollegato.SelectedIndex = -1
                    ObjTipoRicerca.Enabled = False
                End If

            Case "TESTO"
                If Me.Checked = True Then
                    ObjTipoRicerca.Enabled = True
                    ObjTipoRicerca.SelectedIndex = -1
                    ObjTipoRicerca.SelectedIndex = 0
                Else
                    ' This branch does not check ObjTextBox for Nothing, so the "TESTO" case needs
                    ' ObjTipoRicerca.ObjTextBox to be set.
                    ObjTipoRicerca.ObjTextBox.Enabled = False
                    ObjTipoRicerca.ObjTextBox.Text = String.Empty
                    ObjTipoRicerca.Enabled = False
                End If

            Case "DATA"
                ' For "DATA", ObjCollegato must be a Configurazioni.MyPanel, and its Enabled state
                ' follows Checked.
                DirectCast(ObjCollegato, Configurazioni.MyPanel).Enabled = Me.Checked

        End Select
    End Sub

End Class
