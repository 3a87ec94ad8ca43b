' Forwards IceLink log events to an IWebRTCLogProvider. It drops null events, null messages and
' any message containing "report" or "PLI" (case-sensitive), and it swallows exceptions from the
' provider so they do not reach the caller.
Imports PhoenixLibrary
Imports VALMEBEX.IceLink

Public Class LogProv
	Inherits LogProvider

	Private m_Provider As IWebRTCLogProvider

	Public Sub New(prov As IWebRTCLogProvider)
		MyBase.New()

		m_Provider = prov
	End Sub

	Private Sub WriteLog(message As String, ex As Exception)
		Try
			m_Provider.WriteLog(message, ex)
		Catch expError As Exception
		End Try
	End Sub

	Protected Overrides Sub DoLog(logEvent As LogEvent)
		If logEvent Is Nothing Then
			Return
		End If

		Dim message As String = logEvent.Message
		Dim ex As System.Exception = logEvent.Exception
		If message Is Nothing Then
			Return
		End If
		If message.Contains("report") Then
			Return
		End If
		If message.Contains("PLI") Then
			Return
		End If

		WriteLog(message, ex)
	End Sub

End Class
