' Connects a vMix plugin to a serial control surface found by a fixed device name, translating
' surface button, T-bar and key lines into vMix API functions and sending vMix state back as
' button-light commands. Open locates the port, creates the serial link and a three-second ping
' timer; Close disposes both. Incoming lines reach ProcessInput through the LineRead handler.
' State changes, connection and a "Version" line all call Update, which pushes program, preview,
' fade-to-black and overlay lights. The Alt flag, selected overlay channel, cached overlay states
' and last T-bar value are shared between the input and output paths.
Imports vMixAPI
Imports System.Threading
Imports System.IO.Ports
Imports System.Management
Imports System.Collections.Specialized
Public Class vMixControlSurface
	Implements vMixAPI.IvMixPlugin

	Private WithEvents m_API As IvMixAPI
	Private WithEvents m_SerialControl As SerialControl
	Private m_SelectedOverlayChannel As Integer = 0
	Private m_OverlayState As Integer()
	Private m_Alt As Boolean = False
	''' <summary>
	''' Button numbers form fixed ranges: 1-12 overlay, 13-24 program, 25-36 preview, 37-40
	''' overlay-channel select, 41 Alt, 42-44 function keys, 45 and up transitions; for example
	''' button 27 is preview input 3.
	''' </summary>
	Private Const ROW_COUNT As Integer = 12
	Private Const OVERLAY_START As Integer = 1
	Private Const PROGRAM_START As Integer = 13
	Private Const PREVIEW_START As Integer = 25
	Private Const DSK_START As Integer = 37
	Private Const ALT_START As Integer = 41
	Private Const F_START As Integer = 42
	Private Const T_START As Integer = 45

#Region "CONSTANTS"
	Private Const DEVICE_NAME As String = "Arduino Mega 2560"
	Private Const INIT_CMD As String = "Init"
	Private Const PING_CMD As String = "Ping"
	Private Const BUTTON_ON_CMD As String = "B1"
	Private Const BUTTON_OFF_CMD As String = "B0"
	Private Const BUTTON_ON_SINGLE_CMD As String = "B1S"
	Private Const BUTTON_OFF_SINGLE_CMD As String = "B0S"
	Private Const INPUT_COUNT_CMD As String = "IC"
	Private Const LED_BEGIN As String = "LB"
	Private Const LED_WRITE As String = "LW"
#End Region
	Private m_Timer As Stopwatch = Stopwatch.StartNew()
	Private m_LastUpdate As Long = 0
	Private m_LastTBar As Integer = -1

	Private m_PingTimer As Threading.Timer
	Private Const MAX_UPDATE_MILLISECONDS As Integer = 20

	Private Sub m_SerialControl_Connected(sender As Object, e As EventArgs) Handles m_SerialControl.Connected
		' Resetting to -1 lets TBar absorb a first reading of 255 after connecting instead of
		' forcing the fader.
		m_LastTBar = -1
		Update(True)
	End Sub

	''' <summary>
	''' Runs on a timer thread every 3000 ms and only pings when nothing is waiting to be written,
	''' so pings do not pile up; exceptions are swallowed so a failed write does not escape the
	''' timer callback.
	''' </summary>
	Private Sub _PingThread(state As Object)
		Try
			If m_SerialControl IsNot Nothing Then
				If m_SerialControl.WriteBufferLength = 0 Then
					m_SerialControl.WriteLine(PING_CMD)
				End If
			End If
		Catch ex As Exception

		End Try
	End Sub

	Private Sub m_SerialControl_LineRead(sender As Object, e As EventArgs) Handles m_SerialControl.LineRead
		Dim line As String = m_SerialControl.ReadBuffer.ToString()
		If Not String.IsNullOrEmpty(line) Then
			ProcessInput(line)
		End If
	End Sub

	''' <summary>
	''' Command and argument are joined with a comma, e.g. "B1S,27"; integer arguments are converted
	''' to text by the call.
	''' </summary>
	Private Sub SendCmd(cmd As String, Optional arg As String = "")
		If m_SerialControl IsNot Nothing Then
			If Not String.IsNullOrEmpty(arg) Then
				m_SerialControl.WriteLine(cmd & "," & arg)
			Else
				m_SerialControl.WriteLine(cmd)
			End If
		End If
	End Sub

	Public Sub Close() Implements IvMixPlugin.Close
		' The timer is disposed before the serial link so no ping is queued against a disposed
		' connection.
		If m_PingTimer IsNot Nothing Then
			m_PingTimer.Dispose()
			m_PingTimer = Nothing
		End If
		If m_SerialControl IsNot Nothing Then
			m_SerialControl.Dispose()
			m_SerialControl = Nothing
			m_API = Nothing
		End If
	End Sub

	Public Sub Open(api As vMixAPI.IvMixAPI) Implements vMixAPI.IvMixPlugin.Open
		' A second Open is ignored while connected; if no port is found, m_API stays Nothing so a
		' later Open can try again.
		If m_API Is Nothing Then
			Dim sport As String = SerialControl.FindCOMPort(DEVICE_NAME)
			If Not String.IsNullOrEmpty(sport) Then
				m_API = api
				m_SerialControl = New SerialControl(sport)
				m_PingTimer = New Threading.Timer(New TimerCallback(AddressOf _PingThread), Nothing, 3000, 3000)
			End If
		End If
	End Sub

	Private Sub PreviewButton(num As Integer)
		Dim cmds As NameValueCollection = New NameValueCollection
		If Not m_Alt Then
			cmds.Add("Function", "PreviewInput")
		Else
			cmds.Add("Function", "PlayPause")
		End If
		cmds.Add("Input", num)
		m_API.Execute(cmds)
	End Sub

	Private Sub ProgramButton(num As Integer)
		Dim cmds As NameValueCollection = New NameValueCollection
		cmds.Add("Function", "CutDirect")
		cmds.Add("Input", num)
		m_API.Execute(cmds)
	End Sub

	Private Sub Func(num As Integer)
		Dim cmds As NameValueCollection = New NameValueCollection
		cmds.Add("Function", "KeyPress")
		cmds.Add("Value", "SurfaceF" & num)
		m_API.Execute(cmds)
	End Sub

	Private Sub OverlayButton(num As Integer)
		' Channel index 0-3 becomes overlay 1-4, e.g. index 2 with Alt released gives
		' "OverlayInput3".
		Dim overlayNum As Integer = (m_SelectedOverlayChannel + OVERLAY_START)
		Dim cmds As NameValueCollection = New NameValueCollection
		If Not m_Alt Then
			cmds.Add("Function", "OverlayInput" & overlayNum)
		Else
			cmds.Add("Function", "PreviewOverlayInput" & overlayNum)
		End If
		cmds.Add("Input", num)
		m_API.Execute(cmds)
	End Sub

	''' <summary>
	''' The Boolean only selects this overload, which sends the single-button form of the command.
	''' </summary>
	Private Sub ButtonOn(button As Integer, bsingle As Boolean)
		SendCmd(BUTTON_ON_SINGLE_CMD, button)
	End Sub

	Private Sub ButtonOn(button As Integer)
		SendCmd(BUTTON_ON_CMD, button)
	End Sub
	Private Sub ButtonOff(button As Integer)
		SendCmd(BUTTON_OFF_CMD, button)
	End Sub
	Private Sub ButtonOff(button As Integer, bsingle As Boolean)
		SendCmd(BUTTON_OFF_SINGLE_CMD, button)
	End Sub

	Private Sub DSK(num As Integer)
		' Only channels 1-4 are accepted and stored zero-based; other numbers leave the selection
		' unchanged.
		If num > 0 And num <= 4 Then
			m_SelectedOverlayChannel = num - 1

			UpdateOverlayChannel()
		End If
	End Sub

	Private Sub UpdateOverlayChannel()
		' Lights the channel's select button, e.g. index 1 lights button 38.
		SendCmd(BUTTON_ON_SINGLE_CMD, (DSK_START + (m_SelectedOverlayChannel)))
		If m_OverlayState IsNot Nothing Then
			' The cached value is the input shown on that overlay; 1-12 lights that overlay-row
			' button, anything else clears the row.
			Dim selOverlayState As Integer = m_OverlayState(m_SelectedOverlayChannel)
			If selOverlayState > 0 And selOverlayState <= ROW_COUNT Then
				ButtonOn(OVERLAY_START + (selOverlayState - 1), True)
			Else
				' Overlay is off for this Channel, so remove it from the interface
				ButtonOff(OVERLAY_START, True)
			End If
		Else
			ButtonOff(OVERLAY_START, True)
		End If
	End Sub

	Private Sub TBar(i As Integer)
		If i >= 0 AndAlso i <= 255 Then
			' Values outside 0-255 are ignored, and a 255 arriving first after connecting is only
			' recorded.
			If m_LastTBar = -1 And i = 255 Then
				m_LastTBar = 255
			Else
				Dim cmds As NameValueCollection = New NameValueCollection
				cmds.Add("Function", "SetFader")
				cmds.Add("Value", i)
				m_API.Execute(cmds)
				m_LastTBar = i
			End If
		End If
	End Sub

	Private Sub Transition(num As Integer)
		Dim cmds As NameValueCollection = New NameValueCollection
		Select Case (num)
			Case 1
				cmds.Add("Function", "FadeToBlack")
			Case 2
				cmds.Add("Function", "Transition1")
			Case 3
				cmds.Add("Function", "Transition2")
			Case 4
				cmds.Add("Function", "Cut")
		End Select
		m_API.Execute(cmds)
	End Sub
	Private Sub ProcessInput(line As String)

		Try
			Dim args() As String = line.Split(","c)
			' Expects "type,value" lines; any other field count, such as a bare "Pong", does
			' nothing.
			If args.Length = 2 Then
				Dim cmds As NameValueCollection = New NameValueCollection
				Select Case (args(0))
					Case "B"
						Dim i As Integer = 0
						If Integer.TryParse(args(1), i) Then
							' Alt is tested first because 41 lies between the channel-select and
							' function ranges; the rest are tested from the highest start down so
							' each range catches only its own numbers, e.g. 43 becomes Func(2),
							' "SurfaceF2". Numbers below 1 match nothing.
							If i = ALT_START Then
								m_Alt = True
							ElseIf i >= T_START Then
								Transition(i + 1 - T_START)
							ElseIf i >= F_START Then
								Func(i + 1 - F_START)
							ElseIf i >= DSK_START Then
								DSK(i + 1 - DSK_START)
							ElseIf i >= PREVIEW_START Then
								PreviewButton(i + 1 - PREVIEW_START)
							ElseIf i >= PROGRAM_START Then
								ProgramButton(i + 1 - PROGRAM_START)
							ElseIf i >= OVERLAY_START Then
								OverlayButton(i + 1 - OVERLAY_START)
							End If
						End If
					' A button-up line only matters for Alt, which is held rather than toggled.
					Case "BU"
						Dim i As Integer = 0
						If Integer.TryParse(args(1), i) Then
							If i = ALT_START Then
								m_Alt = False
							End If

						End If
					Case "T"

						Dim i As Integer = 0
						If Integer.TryParse(args(1), i) Then
							TBar(i)
						End If
					Case "K"
					Case "Version"
						' A "Version" line resends Init and the full state.
						Update(True)
				End Select
			Else
				Select Case args(0)
					Case "Pong"
				End Select
			End If
		Catch ex As Exception

		End Try
	End Sub

	Private Sub Update(init As Boolean)
		Try
			' Throttles pushes: if the last one ended under 20 ms ago (e.g. at 1000 with the clock
			' now at 1010), it sleeps 20 ms first.
			If m_LastUpdate + MAX_UPDATE_MILLISECONDS >= m_Timer.ElapsedMilliseconds Then
				Threading.Thread.Sleep(MAX_UPDATE_MILLISECONDS)
			End If
			If init Then
				SendCmd(INIT_CMD)
			End If

			Dim state As vMixState = Me.m_API.GetState(False)
			SendCmd(INPUT_COUNT_CMD, state.Inputs)
			' Output 5 lights program button 17; an output outside 1-12 clears the program row.
			If state.Output > 0 And state.Output <= ROW_COUNT Then
				ButtonOn(PROGRAM_START + (state.Output - 1), True)
			Else
				ButtonOff(PROGRAM_START, True)
			End If
			If state.Preview > 0 And state.Preview <= ROW_COUNT Then
				ButtonOn(PREVIEW_START + (state.Preview - 1), True)
			Else
				ButtonOff(PREVIEW_START, True)
			End If

			' Cached so a later channel selection can redraw the overlay row without fetching
			' state again.
			m_OverlayState = state.Overlays
			If state.FTB Then
				ButtonOn(T_START)
			Else
				ButtonOff(T_START)
			End If
			UpdateOverlayChannel()

			' Stamped after sending, so the throttle measures from the end of the last push.
			m_LastUpdate = m_Timer.ElapsedMilliseconds
		Catch ex As Exception

		End Try
	End Sub

	Private Sub m_API_StateChanged(sender As Object, e As EventArgs) Handles m_API.StateChanged
		' State changes are ignored until the serial link exists.
		If m_SerialControl IsNot Nothing Then
			Update(False)
		End If
	End Sub

End Class
Public Class vMixControlSurfaceException
	Inherits Exception

	Public Sub New(message As String)
		MyBase.New(message)
	End Sub

End Class
