''' <summary>
''' Presents one enumerated channel as a named device with exactly one capture channel at index 0.
''' </summary>
Public Class MagewellDevice
	Inherits AVSDK.AVDevice
	Private m_Info As MWInfo
	Private m_Name As String

	Friend Sub New(inf As MWInfo, szName As String)
		m_Info = inf
		m_Name = szName
	End Sub

	Friend ReadOnly Property Info As MWInfo
		Get
			Return m_Info
		End Get
	End Property


	''' <summary>
	''' Each call builds a new MagewellChannel, which opens its own handle on first use. Any other
	''' index or type gives Nothing.
	''' </summary>
	Public Overrides Function GetChannel(index As Integer, type As AVSDK.AVChannelType) As AVSDK.AVChannel
		If index = 0 And type = AVSDK.AVChannelType.Capture Then
			Return New MagewellChannel(Me)
		End If
		Return Nothing
	End Function

	Public Overrides Function GetChannelCount(type As AVSDK.AVChannelType) As Integer
		If type = AVSDK.AVChannelType.Capture Then
			Return 1
		End If
		Return 0
	End Function

	Public Overrides ReadOnly Property Name As String
		Get
			Return m_Name
		End Get
	End Property


End Class
