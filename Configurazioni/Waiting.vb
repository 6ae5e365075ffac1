''' <summary>
''' Shows a modal progress window for a list of operations, pacing the bar by the seconds the
''' previous run took. The caller fills OperationsInProgress, calls WaitingStart, which sizes the
''' bar and blocks in ShowDialog, and calls NextStep as each operation ends. With no history and 4
''' operations, the reference becomes 25 and Maximum 25 * 4 / 1 = 100, then 110. A timer moves the
''' bar, rescales its interval as each operation begins and shows the operation's name with one to
''' five dots. After the last NextStep, each tick halves the remaining gap, and the third closes the
''' form and keeps this run's timings.
''' </summary>
Public Class Waiting

	<CLSCompliant(False)>
	Public Property ConfigurazioniSoftware As ConfigurazioniSoftware

	Private ReadOnly ProgressExport As New MyProgressBar
	Private ReadOnly lblInProcess As New MyLabel(1)
	Private ReadOnly WaitingTimer As New System.Windows.Forms.Timer
	Private StartingTime As Date
	Public Property LastExecutionProgress As New List(Of Integer)
	Public Property ActiveExecutionProgress As New List(Of Integer)
	Public Property OperationsInProgress As New List(Of String)
	Private ActiveOperation As Integer
	Public Property IsAlive As Boolean = True
	Private ExecutedTimes As Integer = 0
	Private LastExecutedProcess As Integer = 0
	Private ExecutedTimesEnd As Integer = 0
	Public Sub New()
		InitializeComponent()
	End Sub

	Private Sub Form_Load(sender As Object, e As EventArgs) Handles Me.Load

		Me.Cursor = Cursors.WaitCursor
		AddHandler WaitingTimer.Tick, New EventHandler(AddressOf WaitingTimer_Tick)

		Me.Visible = False

		Me.ConfigurazioniSoftware.DefinizioneObjStd(Me, "")

		With ProgressExport
			.Top = MyUiScale.ActiveMonitor.Bounds.Height * 0.02
			.Height = MyUiScale.ActiveMonitor.Bounds.Height * 0.03
			.Left = MyUiScale.ActiveMonitor.Bounds.Width * 0.01
			.Width = MyUiScale.ActiveMonitor.Bounds.Width * 0.5
			.Visible = True
			Me.Controls.Add(ProgressExport)
		End With

		With lblInProcess
			.Top = ProgressExport.Top + ProgressExport.Height + MyUiScale.ActiveMonitor.Bounds.Width * 0.01
			.Left = ProgressExport.Left
			.BackgroundStyle.TextAlignment = DevComponents.DotNetBar.eStyleTextAlignment.Near
			.BackgroundStyle.PaddingLeft = 5
			Me.Controls.Add(lblInProcess)
		End With

		Me.Width = ProgressExport.Left * 2 + ProgressExport.Width

		Call ConfiguraOggetti()

		Me.Visible = True
	End Sub
	Private Sub ConfiguraOggetti()
		Me.ConfigurazioniSoftware.ConfigurazioneStandardOggetti(Me, Nothing)

		lblInProcess.Width = ProgressExport.Width
		lblInProcess.Height = MyUiScale.ActiveMonitor.Bounds.Height * 0.03
		Me.Height = lblInProcess.Top + lblInProcess.Height + MyUiScale.ActiveMonitor.Bounds.Height * 0.035

		Call CenterToActiveScreen()
	End Sub

	Public Sub WaitingStart()
		WaitingTimer.Interval = 1000
		If LastExecutionProgress.Count = 0 Then LastExecutionProgress.Add(100 / OperationsInProgress.Count)
		ProgressExport.Maximum = LastExecutionProgress(LastExecutionProgress.Count - 1) * OperationsInProgress.Count / LastExecutionProgress.Count

		ProgressExport.Maximum = ProgressExport.Maximum * 1.1

		ProgressExport.Value = 1

		WaitingTimer.Start()

		StartingTime = Now()

		Me.ShowDialog()
	End Sub

	Private Sub WaitingTimer_Tick(sender As Object, e As System.EventArgs)
		If ActiveOperation = OperationsInProgress.Count Then
			ExecutedTimesEnd += 1
			WaitingTimer.Interval = 1000 / ExecutedTimesEnd

			ProgressExport.Value += (ProgressExport.Maximum - ProgressExport.Value) / 2

			If ExecutedTimesEnd >= 3 Then
				Call WaitingEnd()
			End If
		Else
			If ProgressExport.Value < ProgressExport.Maximum - 3 Then ProgressExport.Value += 1
			If LastExecutedProcess < ActiveOperation Then
				' The timer takes no interval under 1 ms, which a bar still at 0 would give.
				If LastExecutionProgress.Count <= LastExecutedProcess OrElse LastExecutionProgress(LastExecutedProcess) = 0 Then
					If LastExecutionProgress.Count > LastExecutedProcess Then
						WaitingTimer.Interval = Math.Max(1, WaitingTimer.Interval * ProgressExport.Value / 10)
					End If
				Else
					If LastExecutionProgress.Count > LastExecutedProcess Then
						WaitingTimer.Interval = Math.Max(1, (WaitingTimer.Interval * ProgressExport.Value) / LastExecutionProgress(LastExecutedProcess))
					End If
				End If
				LastExecutedProcess = ActiveOperation
			End If
		End If
		If Me.IsAlive Then
			ExecutedTimes += 1
			lblInProcess.Text = OperationsInProgress(LastExecutedProcess) & New String("."c, ExecutedTimes)
			If ExecutedTimes = 5 Then ExecutedTimes = 0
		End If
	End Sub

	Public Sub NextStep()
		ActiveOperation += 1
		ActiveExecutionProgress.Add(DateDiff(DateInterval.Second, StartingTime, Now))
	End Sub
	Private Sub WaitingEnd()

		ProgressExport.Value = ProgressExport.Maximum
		WaitingTimer.Stop()
		For i As Integer = ActiveExecutionProgress.Count To ActiveOperation - 1
			ActiveExecutionProgress.Add(DateDiff(DateInterval.Second, StartingTime, Now))
		Next
		' These timings become the reference a later WaitingStart scales from; a later run
		' records its own from the first operation.
		LastExecutionProgress = ActiveExecutionProgress
		ActiveExecutionProgress = New List(Of Integer)
		ActiveOperation = 0
		LastExecutedProcess = 0
		ExecutedTimesEnd = 0
		Me.IsAlive = False
		Me.Close()
	End Sub

End Class
