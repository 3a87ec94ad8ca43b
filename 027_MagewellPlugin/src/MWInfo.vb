''' <summary>
''' Holds a channel's info record and device path from enumeration, so a channel can later be opened
''' by its path and labelled by its indexes.
''' </summary>
Friend Class MWInfo
	Private m_Info As LibMWCapture.MWCAP_CHANNEL_INFO
	Private m_DevicePath As String
	Public Sub New(inf As LibMWCapture.MWCAP_CHANNEL_INFO, szDevicePath As String)
		m_Info = inf
		m_DevicePath = szDevicePath
	End Sub
	Public ReadOnly Property Info As LibMWCapture.MWCAP_CHANNEL_INFO
		Get
			Return m_Info
		End Get
	End Property

	Public ReadOnly Property DevicePath As String
		Get
			Return m_DevicePath
		End Get
	End Property
End Class
