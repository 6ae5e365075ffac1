''' <summary>
''' Exports GridToExport_New to a workbook, showing the progress row by row, then shows the
''' workbook and closes. With HasImmediateRun the export starts as soon as the window opens;
''' otherwise it starts from the window's button.
''' </summary>
Public Class ExportGrid
    Inherits Configurazioni.MyForm

    Public Property GridToExport_New As Configurazioni.MyDataGrid_New
    ''' <summary>
    ''' Folder of the photo thumbnails, with the closing backslash.
    ''' </summary>
    Public Property ImagePathDefault As String = String.Empty
    Public Property HasImmediateRun As Boolean

    Private ReadOnly ProgressExport As New Configurazioni.MyProgressBar
    Private ReadOnly lblInProcess As New Configurazioni.MyLabel(1)
    Private ReadOnly btnEsporta As New Configurazioni.MyButton(1)
    Private ReadOnly ExcelFunctions As New FunzioniExcel
    Private WithEvents Export As ExportToExcel

    Private Sub ExportGrid_Load(sender As Object, e As EventArgs) Handles Me.Load
        Me.Visible = False

        Me.ConfigurazioniSoftware.DefinizioneObjStd(Me)
        Me.Text = Me.ConfigurazioniSoftware.DescrizioniInLingua(Me.ConfigurazioniSoftware.Constants.StandardDescriptions.ExportExcelForm)

        With ProgressExport
            .Top = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Height * 0.02
            .Height = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Height * 0.03
            .Left = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.01
            .Width = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.5
            .Visible = True
            Me.Controls.Add(ProgressExport)
        End With

        With lblInProcess
            .Top = ProgressExport.Top + ProgressExport.Height + Configurazioni.MyUiScale.ActiveMonitor.Bounds.Width * 0.01
            .Left = ProgressExport.Left
            .BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
            .BackgroundStyle.PaddingLeft = 5
            Me.Controls.Add(lblInProcess)
        End With

        With btnEsporta
            .IndiceDescrizione = ConfigurazioniSoftware.Constants.StandardDescriptions.ExportExcelForm
            .Visible = Not Me.HasImmediateRun
            AddHandler .Click, AddressOf btnEsporta_Click
            Me.Controls.Add(btnEsporta)
        End With

        Me.Width = ProgressExport.Left * 2 + ProgressExport.Width

        Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

        lblInProcess.Width = ProgressExport.Width
        lblInProcess.Height = Configurazioni.MyUiScale.ActiveMonitor.Bounds.Height * 0.03
        btnEsporta.Top = lblInProcess.Top + lblInProcess.Height + Configurazioni.MyUiScale.ActiveMonitor.Bounds.Height * 0.01
        btnEsporta.Left = ProgressExport.Left + ProgressExport.Width - btnEsporta.Width
        ' The button's row is left out when it is hidden.
        Me.Height = If(btnEsporta.Visible, btnEsporta.Top + btnEsporta.Height, lblInProcess.Top + lblInProcess.Height) + Configurazioni.MyUiScale.ActiveMonitor.Bounds.Height * 0.035

        Me.CenterToActiveScreen()
    End Sub

    Private Sub ExportGrid_Shown(sender As Object, e As EventArgs) Handles Me.Shown
        If Me.HasImmediateRun Then Esporta()
    End Sub

    Private Sub btnEsporta_Click(sender As Object, e As EventArgs)
        btnEsporta.Enabled = False
        Esporta()
    End Sub

    ''' <summary>
    ''' Runs the export on this thread, so the bar and the label are repainted by hand at each
    ''' row; then shows the workbook and closes the window when the workbook's window is closed.
    ''' </summary>
    Private Sub Esporta()
        Me.Cursor = Cursors.WaitCursor
        Export = New ExportToExcel With {.ConfigurazioniSoftware = Me.ConfigurazioniSoftware, .GridToExport_New = Me.GridToExport_New, .ImagePathDefault = Me.ImagePathDefault}
        Dim Workbook As SpreadsheetGear.IWorkbook = Export.Esporta()
        Me.Cursor = Cursors.Default

        ExcelFunctions.ShowWorkbook(Workbook, Me.ConfigurazioniSoftware)
        Me.Close()
    End Sub

    Private Sub Export_IniziaElaborazione(ByVal MaxRecord As Integer) Handles Export.IniziaElaborazione
        ProgressExport.Value = 0
        ProgressExport.Maximum = MaxRecord
        ProgressExport.Refresh()
    End Sub

    Private Sub Export_ContinuaElaborazione(ByVal ExecuteRecord As String) Handles Export.ContinuaElaborazione
        If ProgressExport.Maximum > ProgressExport.Value Then ProgressExport.Value += 1
        lblInProcess.Text = ExecuteRecord
        ProgressExport.Refresh()
        lblInProcess.Refresh()
    End Sub

    Private Sub Export_ElaborazioneTerminata() Handles Export.ElaborazioneTerminata
        ProgressExport.Value = ProgressExport.Maximum
        ProgressExport.Refresh()
    End Sub

End Class
