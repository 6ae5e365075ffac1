''' <summary>
''' Shows the input for the chosen search mode: value 0 shows ObjCombo and enables ObjComboFree,
''' and any other value shows ObjTextBox. A target left as Nothing is skipped.
''' </summary>
Public Class MyCombo_TipoRicerca : Inherits Configurazioni.MyComboBox

#Region "DICHIARAZIONI"
    ''' <summary>
    ''' Each target is optional; a target left as Nothing is skipped by the handler.
    ''' </summary>
    Private _ObjCombo As Configurazioni.MyComboBoxPartialSearch
    Private _ObjComboFree As Configurazioni.MyComboBox
    Private _ObjTextBox As Configurazioni.MyTextBox
#End Region


    Public Property ObjCombo() As Configurazioni.MyComboBoxPartialSearch
        Get
            Return _ObjCombo
        End Get
        Set(ByVal value As Configurazioni.MyComboBoxPartialSearch)
            _ObjCombo = value
        End Set
    End Property

    Public Property ObjComboFree() As Configurazioni.MyComboBox
        Get
            Return _ObjComboFree
        End Get
        Set(ByVal value As Configurazioni.MyComboBox)
            _ObjComboFree = value
        End Set
    End Property

    Public Property ObjTextBox() As Configurazioni.MyTextBox
        Get
            Return _ObjTextBox
        End Get
        Set(ByVal value As Configurazioni.MyTextBox)
            _ObjTextBox = value
        End Set
    End Property

    Public Sub New()
        MyBase.New(1)
    End Sub

    Private Sub MyCombo_TipoRicerca_SelectedValueChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.SelectedValueChanged
        ' A Nothing value leaves every target as it was; MyCheck_Filtro passes through this state
        ' when it sets SelectedIndex to -1 before choosing 0.
        If SelectedValue IsNot Nothing Then
            ' SelectedValue must convert to an integer. For example, a value of 0 shows and
            ' enables ObjCombo, enables ObjComboFree and hides ObjTextBox, while a value of 1 does
            ' the reverse for ObjTextBox and ObjCombo.
            If CInt(SelectedValue) = 0 Then
                If ObjCombo IsNot Nothing Then
                    ObjCombo.Visible = True
                    ObjCombo.Enabled = True
                End If
                If ObjComboFree IsNot Nothing Then ObjComboFree.Enabled = True

                If ObjTextBox IsNot Nothing Then
                    ObjTextBox.Visible = False
                    ObjTextBox.Enabled = False
                End If
            Else
                ' This branch never changes ObjComboFree, so it stays enabled if it was enabled
                ' before.
                If ObjTextBox IsNot Nothing Then
                    ObjTextBox.Visible = True
                    ObjTextBox.Enabled = True
                End If

                If ObjCombo IsNot Nothing Then
                    ObjCombo.Visible = False
                    ObjCombo.Enabled = False
                End If
            End If
        End If
    End Sub

End Class
