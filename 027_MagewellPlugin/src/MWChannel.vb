''' <summary>
''' Owns an open SDK channel handle, which Dispose closes.
''' </summary>
Friend Class MWChannel
	Implements IDisposable
	Private m_Channel As IntPtr
	Public Sub New(inf As MWInfo)
		m_Channel = LibMWCapture.MWOpenChannelByPath(inf.DevicePath)
		' A zero handle means the path could not be opened; the message gives the board and
		' channel index.
		If m_Channel = IntPtr.Zero Then Throw New MagewellException("Could not open channel " & inf.Info.byBoardIndex & ":" & inf.Info.byChannelIndex)
	End Sub
	Private disposedValue As Boolean ' To detect redundant calls

	' IDisposable
	Protected Overridable Sub Dispose(disposing As Boolean)
		' Guarded so that repeated Dispose calls close the handle only once.
		If Not disposedValue Then
			If m_Channel <> IntPtr.Zero Then
				LibMWCapture.MWCloseChannel(m_Channel)
				m_Channel = IntPtr.Zero
			End If
		End If
		disposedValue = True
	End Sub

	Public ReadOnly Property Channel As IntPtr
		Get
			Return m_Channel
		End Get
	End Property


	' This code added by Visual Basic to correctly implement the disposable pattern.
	Public Sub Dispose() Implements IDisposable.Dispose
		' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
		Dispose(True)
		GC.SuppressFinalize(Me)
	End Sub

End Class
