' Enumerates capture channels once, when the object is constructed. After the library initialises,
' each channel whose info and device path both read successfully is kept. The kept channels are
' sorted by board index and then channel index, and each is wrapped as a device. If initialisation
' fails, the device list stays empty.
Imports System.Text
Public Class MagewellDevices
	Inherits AVSDK.AVDevices
	Private m_Devices As New List(Of MagewellDevice)
	Private Class MWInfoComparer
		Implements IComparer(Of MWInfo)

		''' <summary>
		''' Orders by board index first, then channel index; for example, board 1 channel 2 sorts
		''' before board 2 channel 0.
		''' </summary>
		Public Function Compare(x As MWInfo, y As MWInfo) As Integer Implements IComparer(Of MWInfo).Compare
			If x.Info.byBoardIndex > y.Info.byBoardIndex Then Return 1
			If x.Info.byBoardIndex < y.Info.byBoardIndex Then Return -1
			If x.Info.byChannelIndex > y.Info.byChannelIndex Then Return 1
			If x.Info.byChannelIndex < y.Info.byChannelIndex Then Return -1
			Return 0
		End Function
	End Class

	Public Overrides Function GetDevice(index As Integer) As AVSDK.AVDevice
		Return m_Devices(index)
	End Function

	Public Overrides Function GetDeviceCount() As Integer
		Return m_Devices.Count
	End Function

	Public Sub New()
		If LibMWCapture.MWCaptureInitInstance() Then
			Dim chancount As Integer = LibMWCapture.MWGetChannelCount()
			Dim infs As New List(Of MWInfo)
			For ix As Integer = 0 To chancount - 1
				Dim inf As New LibMWCapture.MWCAP_CHANNEL_INFO
				If LibMWCapture.MWGetChannelInfoByIndex(ix, inf) = LibMWCapture.MWCAP_RETURN_SUCCESS Then
					' Gives the path a capacity of 261 characters for MWGetDevicePath to fill.
					Dim szHubPath As New StringBuilder(261)
					If LibMWCapture.MWGetDevicePath(ix, szHubPath) = LibMWCapture.MWCAP_RETURN_SUCCESS Then
						infs.Add(New MWInfo(inf, szHubPath.ToString))
					End If
				End If
			Next
			infs.Sort(New MWInfoComparer)
			For Each inf As MWInfo In infs
				' Builds the name from the product name, the board index padded to two digits, and
				' the channel index; board 3 channel 1 gives "<product> 03-1".
				Dim tag As String = inf.Info.szProductName & " " & inf.Info.byBoardIndex.ToString("00") & "-" & inf.Info.byChannelIndex
				m_Devices.Add(New MagewellDevice(inf, tag))
			Next
		End If
	End Sub
End Class
