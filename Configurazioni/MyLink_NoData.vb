' A LinkLabel captioned "Cancella Data" that blanks its linked date box when clicked.
Option Explicit On
Option Strict On
Public Class MyLink_NoData
    Inherits LinkLabel

    Public Sub New()
        MyBase.New()

        Me.AutoSize = True
        Me.Text = "Cancella Data"

        Me.Font = MyObjDefinition.FontStd.Label
        Me.TextAlign = ContentAlignment.TopLeft
        Me.LinkBehavior = Windows.Forms.LinkBehavior.HoverUnderline
    End Sub

    Public Property PosizioneRiga As Integer
    Public Property PosizioneColonna As Integer

    Private Sub MyLink_NoData_LinkClicked(sender As Object, e As LinkLabelLinkClickedEventArgs) Handles Me.LinkClicked
        ' With no date box assigned, the click does nothing. Otherwise the text is cleared and the
        ' custom format is set to NoDataValue, so the picker shows that value instead of a date.
        If Me.txtControlData IsNot Nothing Then
            Me.txtControlData.Text = String.Empty
            Me.txtControlData.Format = DateTimePickerFormat.Custom
            Me.txtControlData.CustomFormat = Me.txtControlData.NoDataValue
        End If
    End Sub

    Public Property txtControlData As MyDateBox

End Class
