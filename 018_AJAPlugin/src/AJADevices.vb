Imports AVSDK

''' <summary>
''' AJADevices describes the specific AJA boards found in the host system
''' </summary>
Public Class AJADevices
	Inherits AVDevices
	Public Sub New()
	End Sub

       ''' <summary>
       ''' A new AJADevice is built on every call; nothing is cached.
       ''' </summary>
       Public Overrides Function GetDevice(index As Integer) As AVDevice
           Return New AJADevice(index)
       End Function

       ''' <summary>
       ''' Asked from the driver on every call, so the count follows the cards present.
       ''' </summary>
       Public Overrides Function GetDeviceCount() As Integer
           Return AJANative.AJAGetNumDevices()
       End Function
End Class
