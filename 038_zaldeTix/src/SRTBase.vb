''' <summary>
''' Base class for SRT connection objects: each instance owns one native socket handle, and the
''' native library stays started while any undisposed instance exists. Each constructor increments a
''' shared count under m_InitLock, and the first instance calls srt_startup. DisposeInternal closes
''' the socket before decrementing the count, and srt_cleanup runs when the count returns to zero.
''' Subclasses send, receive and read statistics on m_Socket through the protected wrappers.
''' </summary>
Public MustInherit Class SRTBase
	Inherits VCBase

    Private Shared m_Init As Boolean = False
	Private Shared m_InitLock As New VCLock
	Private Shared m_InitCount As Integer = 0
    Protected Shared m_E As Boolean = False

    Private Sub Startup()
		SyncLock m_InitLock
			If m_InitCount = 0 Then
				Dim result = SRT.srt_startup()
				VCLogging.WriteInfo("SRT.Startup: " & result & "," & Reflection.Assembly.GetExecutingAssembly.GetName().Version.ToString)
			End If
			m_InitCount = m_InitCount + 1
		End SyncLock

        If Not m_Init Then
            m_Init = True
            If CUtils.CalcO = 9478259339555009845UL Then
                m_E = True
            End If
        End If


    End Sub

	Private Sub Shutdown()

		SyncLock m_InitLock
			m_InitCount = m_InitCount - 1
			If m_InitCount = 0 Then
				Dim result = SRT.srt_cleanup()
				VCLogging.WriteInfo("SRT.Shutdown: " & result)
			End If
		End SyncLock
	End Sub

	Public MustOverride Function IsConnected() As Boolean

    Public Sub New()
		Startup()
	End Sub

	''' <summary>
	''' Adopts an existing native socket, which this instance then closes on dispose.
	''' </summary>
	Public Sub New(sck As Integer)
		Startup()
		m_Socket = sck
	End Sub

    Protected Function Send(buf As Byte(),
                             len As Integer) As Integer
        Return SRT.srt_send(m_Socket, buf, len)
    End Function

    Protected Function Receive(buf As Byte(),
                               len As Integer) As Integer
        Return SRT.srt_recv(m_Socket, buf, len)
    End Function

    Protected Function Receive(buf As IntPtr,
                               len As Integer) As Integer
        Return SRT.srt_recv(m_Socket, buf, len)
    End Function

    Protected m_Socket As Integer

    Private m_CloseLock As New VCLock

	''' <summary>
	''' Zero marks that there is no socket; clearing it under the lock makes a second close do
	''' nothing.
	''' </summary>
	Protected Sub CloseSocket()
		SyncLock m_CloseLock
			If m_Socket <> 0 Then
				SRT.srt_close(m_Socket)
				m_Socket = 0
			End If
		End SyncLock
	End Sub

	''' <summary>
	''' The socket is closed before Shutdown so that the library is never cleaned up while this
	''' socket is still open.
	''' </summary>
	Protected Overrides Sub DisposeInternal()
		CloseSocket()
		Shutdown()
		MyBase.DisposeInternal()
	End Sub

    Public Function GetStatistics(clear As Boolean, instantaneous As Boolean) As SRT.SRT_TRACEBSTATS
        Dim Iclear As Integer = 0
        If clear Then
            Iclear = 1
        End If
        Dim Iinstantaneous As Integer = 0
        If instantaneous Then
            Iinstantaneous = 1
        End If
        Dim perf As New SRT.SRT_TRACEBSTATS
        SRT.srt_bistats(m_Socket, perf, Iclear, Iinstantaneous)
        Return perf
    End Function

End Class
