''' <summary>
''' Enumerates devices through the native library and wraps each one as an AJADevice that owns a
''' native handle. On opening, each device has its routing cleared, records whether it supports
''' several formats at once, and gets a display name unique among open devices. Channels are created
''' on request and hold the device so they can reach its handle. Disposing the device releases the
''' handle once.
''' </summary>
Public Class AJADevices
    Inherits AVSDK.AVDevices


    Sub New()
        MyBase.New()
    End Sub
    Public Overrides Function GetDevice(ByVal index As Integer) As AVSDK.AVDevice

        Return New AJADevice(index)

    End Function

    Public Overrides Function GetDeviceCount() As Integer

        Return AJANative.AJAGetNumDevices()

    End Function

End Class

Public Class AJADevice
    Inherits AVSDK.AVDevice
    ''' <summary>
    ''' Native handle filled by AJACreateDevice; channels use it directly, and disposal resets it to
    ''' zero.
    ''' </summary>
    Friend m_Device As IntPtr
    Private m_Index As Integer = 0
    Private m_MultiFormat As Boolean = False
    Private m_Name As String
    ''' <summary>
    ''' Shared across all devices and indexed by device index, holding the names already handed out;
    ''' it has 16 slots, indexes 0 to 15.
    ''' </summary>
    Private Shared m_NameCache(15) As String

    Private Shared Function NameExists(ByVal szName As String) As Boolean

        For Each s As String In m_NameCache
            If s = szName Then Return True
        Next

        Return False
    End Function
    Private Shared Function GetName(ByVal device As IntPtr) As String
        Select Case AJANative.AJAGetBoardID(device)
            Case AJANative.NTV2BoardID.BOARD_ID_KONA3G
                Return "Kona 3G"
            Case AJANative.NTV2BoardID.BOARD_ID_KONA3GQUAD
                Return "Kona 3G Quad"
            Case AJANative.NTV2BoardID.BOARD_ID_CORVID88
                Return "Corvid 88"
            Case AJANative.NTV2BoardID.BOARD_ID_IO4K, AJANative.NTV2BoardID.BOARD_ID_IO4KUFC
                Return "IO4K"
            Case AJANative.NTV2BoardID.BOARD_ID_LHI, AJANative.NTV2BoardID.BOARD_ID_LHI_DVI, AJANative.NTV2BoardID.BOARD_ID_LHI_T
                Return "Kona LHi"
            Case AJANative.NTV2BoardID.BOARD_ID_KONA4, AJANative.NTV2BoardID.BOARD_ID_KONA4UFC
                Return "Kona 4"
            Case AJANative.NTV2BoardID.BOARD_ID_IOXT
                Return "IOXT"
        End Select

        Return "AJA"
    End Function
    Private Shared Function GetIndexedName(ByVal device As IntPtr, ByVal index As Integer) As String
        Dim i As Integer
        Dim szDevName As String = GetName(device)

        Dim szName As String = szDevName
        i = 1

        ' This index's own slot is cleared first, so reopening the same index can get its old name
        ' back.
        m_NameCache(index) = ""
        ' Numbering starts at 2: two boards with the same base name B at indexes 0 and 1 become
        ' "B" and "B 2".
        While NameExists(szName)
            i += 1
            szName = szDevName + " " + i.ToString
        End While

        m_NameCache(index) = szName

        Return szName
    End Function
    Sub New(ByVal index As Integer)
        m_Index = index
        Dim rc As Integer = AJANative.AJACreateDevice(index, m_Device)
        ' A nonzero return code means the native open failed, and that code is put into the
        ' message.
        If rc <> 0 Then
            Throw New AJAException("Error Creating Device: " + rc.ToString())
        End If

        AJANative.AJAClearRouting(m_Device)

        m_MultiFormat = AJANative.AJACanDoMultiFormat(m_Device)
        m_Name = GetIndexedName(m_Device, index)
    End Sub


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
        ' The handle is zeroed after release, so a repeated dispose does not destroy it twice.
        If m_Device <> IntPtr.Zero Then
            AJANative.AJADestroyDevice(m_Device)
            m_Device = IntPtr.Zero
        End If

        MyBase.DisposeInternal()
    End Sub
    Public Overrides Function GetChannel(ByVal index As Integer, ByVal type As AVSDK.AVChannelType) As AVSDK.AVChannel

        If type = AVSDK.AVChannelType.Output Then
            If (AJANative.AJAGetOutputCount(m_Device) = 1) And (AJANative.AJAGetFrameStoreCount(m_Device) = 2) Then
                index = 1   'For Input 2 H5's have 2 frame stores so outputs are on frame store 1
            End If
        End If

        Return New AJAChannel(Me, index, type)

    End Function

    Public Overrides Function GetChannelCount(ByVal type As AVSDK.AVChannelType) As Integer

        If type = AVSDK.AVChannelType.Input Then
            Return AJANative.AJAGetInputCount(Me.m_Device)
        Else
            Return AJANative.AJAGetOutputCount(Me.m_Device)
        End If
    End Function

End Class
