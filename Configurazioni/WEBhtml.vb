''' <summary>
''' Downloads the text at a URL on a background thread and reports the end back on the creating
''' thread. The constructor starts the thread and a 50 ms Windows Forms timer, which ticks through
''' the creating thread's message loop. Once a tick finds the thread ended, it stops the timer and
''' raises the shared WebHtml_Done event for this instance. A failed download leaves GetHtml empty
''' and keeps the exception, and TimeTook holds the elapsed milliseconds either way. IsReady can be
''' polled instead of handling the event.
''' </summary>
<CLSCompliant(False)>
Public Class WEBhtml
	Public Shared Event WebHtml_Done(ByRef sender As WEBhtml)
	Private thrd As System.Threading.Thread
	Private Err As Exception
	Private BytesUsed As ULong = 0
	Private Time As UInteger = 0
	Private Html As String = ""
	Private Url As String
	Private tmr As New System.Windows.Forms.Timer
	Friend Shared Sub RaiseDone(ByRef wh As WEBhtml)
		RaiseEvent WebHtml_Done(wh)
	End Sub
	Private Sub initialize()
		tmr.Interval = 50
		AddHandler tmr.Tick, AddressOf Tick
		tmr.Enabled = True
		tmr.Start()
	End Sub
	Public Sub New(ByVal Url As String)
		Me.Url = Url
		thrd = New System.Threading.Thread(AddressOf WEB_POST)
		Call initialize()
		thrd.Start()
	End Sub
	Private Sub Tick(ByVal sender As Object, ByVal e As EventArgs)
		If thrd.IsAlive = False Then
			tmr.Enabled = False
			RaiseDone(Me)
		End If
	End Sub
	Private Sub WEB_POST()
		Dim StartTicks As Integer = My.Computer.Clock.TickCount
		Try
			Using cln As New Net.WebClient
				Html = cln.DownloadString(Url)
			End Using
			Time = CUInt(My.Computer.Clock.TickCount - StartTicks)
		Catch ex As Exception
			Err = ex
			Time = CUInt(My.Computer.Clock.TickCount - StartTicks)
			Html = ""
		End Try
	End Sub
	Public ReadOnly Property Exception As Exception
		Get
			Return Err
		End Get
	End Property
	<CLSCompliant(False)>
	Public ReadOnly Property TimeTook As UInteger
		Get
			Return Time
		End Get
	End Property

	<CLSCompliant(False)>
	Public ReadOnly Property Bytes As ULong
		Get
			Return BytesUsed
		End Get
	End Property

	Public ReadOnly Property GetHtml As String
		Get
			Return Html
		End Get
	End Property

	Public ReadOnly Property IsReady As Boolean
		Get
			Return Not thrd.IsAlive
		End Get
	End Property
End Class
