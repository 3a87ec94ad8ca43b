' Wraps one AJA card, opened by index through the native layer, and exposes its name, capabilities
' and channels to the AVSDK device model. The constructor opens the card and throws AJAException
' on any non-zero result. It then clears routing, caches the multi-format flag and gives the card
' a display name that is unique within the process. Uniqueness comes from a shared 16-slot name
' cache keyed by device index. Capability properties and channel counts query the native handle on
' each call. DisposeInternal releases the handle before the base cleanup runs.
Imports AVSDK

Public Class AJADevice
    Inherits AVDevice

    Friend m_Device As IntPtr
    Private m_Index As Integer = 0
    Private m_MultiFormat As Boolean = False
    Private m_Name As String

    ''' <summary>
    ''' One slot per device index, so GetIndexedName throws IndexOutOfRangeException for indexes
    ''' outside 0 to 15; unused slots stay Nothing.
    ''' </summary>
    Private Shared m_NameCache() As String = New String(15) {}

    Private Shared Function NameExists(ByVal szName As String) As Boolean
        For Each n As String In m_NameCache
            If n = szName Then
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function GetName(ByVal device As IntPtr) As String
        Select Case AJANative.AJAGetDeviceID(device)
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONA3G
                Return "Kona 3G"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONA3GQUAD
                Return "Kona 3G Quad"
            Case AJANative.NTV2DeviceID.DEVICE_ID_CORVID88, AJANative.NTV2DeviceID.DEVICE_ID_CORVID88_GEN3
                Return "Corvid 88"
            Case AJANative.NTV2DeviceID.DEVICE_ID_IO4K, AJANative.NTV2DeviceID.DEVICE_ID_IO4KUFC
                Return "IO4K"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONALHI, AJANative.NTV2DeviceID.DEVICE_ID_KONALHIDVI
                Return "Kona LHi"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONA4, AJANative.NTV2DeviceID.DEVICE_ID_KONA4UFC
                Return "Kona 4"
            Case AJANative.NTV2DeviceID.DEVICE_ID_IOXT
                Return "IOXT"
            Case AJANative.NTV2DeviceID.DEVICE_ID_IOX3
                Return "IOX3"
            Case AJANative.NTV2DeviceID.DEVICE_ID_IO4KPLUS
                Return "IO4K Plus"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONAHDMI
                Return "Kona HDMI"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONA5
                Return "Kona 5"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONA5_8KMK, AJANative.NTV2DeviceID.DEVICE_ID_KONA5_8K, AJANative.NTV2DeviceID.DEVICE_ID_KONA5_2X4K
                Return "Kona 5 12G"
            Case AJANative.NTV2DeviceID.DEVICE_ID_CORVID44_2X4K, AJANative.NTV2DeviceID.DEVICE_ID_CORVID44_8K, AJANative.NTV2DeviceID.DEVICE_ID_CORVID44_8KMK
                Return "Corvid 44 12G"
            Case AJANative.NTV2DeviceID.DEVICE_ID_TTAP_PRO
                Return "T-TAP Pro"
            Case AJANative.NTV2DeviceID.DEVICE_ID_KONAX, AJANative.NTV2DeviceID.DEVICE_ID_KONAXM
                Return "Kona X"
            Case AJANative.NTV2DeviceID.DEVICE_ID_IP25_R, AJANative.NTV2DeviceID.DEVICE_ID_IP25_T
                Return "IP25"
        End Select
        ' Any device ID not listed above falls back to the generic name.
        Return "AJA"
    End Function

    Private Shared Function GetIndexedName(ByVal device As IntPtr, ByVal index As Integer) As String
        Dim name As String = GetName(device)
        Dim n As String = name
        Dim i As Integer = 1
        ' The caller's own slot is blanked first, so reopening the same index does not collide
        ' with that index's earlier name.
        m_NameCache(index) = ""
        ' Adds " 2", " 3" and so on until no slot holds the name: with two Kona 4 cards at indexes
        ' 0 and 1, index 0 gets "Kona 4" and index 1 skips it and gets "Kona 4 2".
        While NameExists(n)
            i += 1
            n = name + " " + CStr(i)
        End While
        m_NameCache(index) = n
        Return n
    End Function

    Public Sub New(ByVal index As Integer)
        m_Index = index
        ' The native call fills m_Device by reference; zero means success and any other value is
        ' raised as an AJAException.
        Dim ret As Integer = [AJANative].AJACreateDevice(index, m_Device)
        If ret <> 0 Then
            If ret = -5 Then
                Throw New AJAException("AJA device requires Driver Version 14 or higher to be installed. This can be found on the AJA web site.")
            Else
                Throw New AJAException("Error Creating Device: " + CStr(ret))
            End If
        End If
        Call [AJANative].AJAClearRouting(m_Device)
        m_MultiFormat = AJANative.AJACanDoMultiFormat(m_Device)
        ' The name is assigned last, so a failed open throws before the shared cache is touched.
        m_Name = GetIndexedName(m_Device, index)
    End Sub

    Public ReadOnly Property IsMultiHDMI() As Boolean
        Get
            If AJANative.AJAGetHDMIInputs(m_Device) > 1 Then
                Return True
            Else
                Return False
            End If
        End Get
    End Property

    Public ReadOnly Property IsSingleFrameBuffer4K() As Boolean
        Get
            Return AJANative.AJAGetSingleFrameBuffer4K(m_Device)
        End Get
    End Property

    Public Function IsSignalDetect4K(ByVal connector As AVVideoConnector) As Boolean
        If connector = AVVideoConnector.HDMI4K Then
            Return True
        ElseIf (IsMultiHDMI Or IsSingleFrameBuffer4K) Then
            Return True
        End If
        Return False
    End Function

    Public ReadOnly Property MultiFormat() As Boolean
        Get
            Return m_MultiFormat
        End Get
    End Property

    Public ReadOnly Property Index() As Integer
        Get
            Return m_Index
        End Get
    End Property

    Public Overrides ReadOnly Property Name() As String
        Get
            Return m_Name
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        ' Zeroing the handle after destruction makes later dispose calls skip the native release.
        If m_Device <> IntPtr.Zero Then
            AJANative.AJADestroyDevice(m_Device)
            m_Device = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Function GetChannel(ByVal index As Integer, ByVal type As AVChannelType) As AVChannel
        If type = AVChannelType.Output Then
            ' On cards with one output and two frame stores, every output channel uses index
            ' 1 whatever index was requested.
            If (AJANative.AJAGetOutputCount(m_Device) = 1) And (AJANative.AJAGetFrameStoreCount(m_Device) = 2) Then
                index = 1
            End If
        End If
        ' The possibly remapped index is passed on, and the channel keeps a reference to this
        ' device.
        Return New AJAChannel(Me, index, type)
    End Function

    Public Overrides Function GetChannelCount(ByVal type As AVChannelType) As Integer
        ' Input channels are counted from the card's inputs, and every other channel type
        ' from its outputs.
        If type = AVChannelType.Input Then
            Return AJANative.AJAGetInputCount(m_Device)
        Else
            Return AJANative.AJAGetOutputCount(m_Device)
        End If
    End Function

End Class
