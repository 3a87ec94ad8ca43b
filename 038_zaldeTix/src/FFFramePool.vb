''' <summary>
''' Wraps native FF frames and packets as VCFrame objects and pools reusable raw frames for
''' encoding. FFFrame exposes each plane of a native frame as a memory buffer and describes the
''' frame with video info. FFPacketFrame exposes an encoded packet as one buffer. On dispose,
''' packets and frames tied to an instance are handed back to it, while pool frames, created with a
''' zero instance, free their own memory. FFFramePool builds its frames through CreateFrames and can
''' grow with AddNewFrame.
''' </summary>
Public Class FFPacketFrame
    Inherits VCFrame

    Private m_NativePacket As vMixCodecLibrary.FFPacket
    Private m_Instance As IntPtr
    Private m_Buffer As VCMemoryBuffer
    Public Sub New(pkt As vMixCodecLibrary.FFPacket, returnInstance As IntPtr)
        m_NativePacket = pkt
        m_Instance = returnInstance
        ' The buffer covers the packet's data pointer and length.
        m_Buffer = New VCMemoryBuffer(m_NativePacket.Buffer, m_NativePacket.Length)
    End Sub
    Protected Overrides Sub DisposeInternal()
        ' Only packets with a native pointer are handed back.
        If m_NativePacket.NativePtr <> IntPtr.Zero Then
            vMixCodecLibrary.FF_ReturnPacket(m_Instance, m_NativePacket)
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Property Timestamp As Long
        Get
            Return m_NativePacket.PTS
        End Get
        Set(value As Long)
            m_NativePacket.PTS = value
        End Set
    End Property

    ''' <summary>
    ''' Duration is always 0 and setting it has no effect; Info returns Nothing for packets.
    ''' </summary>
    Public Overrides Property Duration As Long
        Get
            Return 0
        End Get
        Set(value As Long)

        End Set
    End Property

    Public Overrides ReadOnly Property Info As VCInfo
        Get
            Return Nothing
        End Get
    End Property

    Public Overrides Function GetBuffer(index As Integer) As VCBuffer
        ' A packet has one buffer, so index is ignored.
        Return m_Buffer
    End Function

End Class


Public Class FFFrame
    Inherits VCFrame

    Private m_NativeFrame As vMixCodecLibrary.FFFrame
    Private m_Info As VCVideoInfo
    Private m_Buffers As VCBuffer()
    Private m_Instance As IntPtr

    Protected Overrides Sub DisposeInternal()
        ' A frame tied to an instance goes back to it; pool frames, built with IntPtr.Zero, free
        ' their native memory instead.
        If m_Instance <> IntPtr.Zero Then
            vMixCodecLibrary.FF_ReturnFrame(m_Instance, m_NativeFrame)
        Else
            vMixCodecLibrary.FreeFFMemoryFrame(m_NativeFrame)
        End If

        MyBase.DisposeInternal()
    End Sub

    Public ReadOnly Property NativeFrame As vMixCodecLibrary.FFFrame
        Get
            Return m_NativeFrame
        End Get
    End Property
    ''' <summary>
    ''' Copies timing and flags only, leaving the pixel data untouched.
    ''' </summary>
    Public Sub CopyMetaDataFrom(src As vMixCodecLibrary.FFFrame)
        m_NativeFrame.PTS = src.PTS
        m_NativeFrame.DTS = src.DTS
        m_NativeFrame.Flags = src.Flags
    End Sub

    Public Sub New(f As vMixCodecLibrary.FFFrame, interval As Integer, returnInstance As IntPtr)
        m_Instance = returnInstance
        m_NativeFrame = f
        ' The rectangle covers the whole frame.
        m_Info = New VCVideoInfo(f.StreamIndex, vMixCodecLibrary.GetVCVideoFormat(f.Format), New VCSize(f.Width, f.Height), interval, f.Stride, New VCRectangle(0, 0, New VCSize(f.Width, f.Height)))

        ' One buffer per data plane, each sized as its stride times the full frame height; for
        ' example, stride 1920 at height 1080 gives 2073600 bytes.
        ReDim m_Buffers(f.Data.Length - 1)
        For i = 0 To m_Buffers.Length - 1
            m_Buffers(i) = New VCMemoryBuffer(f.Data(i), f.Stride(i) * f.Height)
        Next
    End Sub

    Public Overrides Property Timestamp As Long
        Get
            Return m_NativeFrame.PTS
        End Get
        Set(value As Long)
            ' Setting the timestamp also sets the decode timestamp to the same value.
            m_NativeFrame.PTS = value
            m_NativeFrame.DTS = value
        End Set
    End Property

    Public Overrides Property Duration As Long
        Get
            Return 0
        End Get
        Set(value As Long)

        End Set
    End Property

    Public Overrides ReadOnly Property Info As VCInfo
        Get
            Return m_Info
        End Get
    End Property

    Public Overrides Function GetBuffer(index As Integer) As VCBuffer
        ' index selects a plane, and values outside the plane count throw.
        Return m_Buffers(index)
    End Function


End Class
Public Class FFFramePool
    Inherits VCFramePool

    Sub New(sz As VCSize, fmt As VCVideoFormat, interval As Integer, num As Integer)
        MyBase.New(CreateFrames(sz, fmt, interval, num))

    End Sub

    Public Shared Function CreateFrames(sz As VCSize, fmt As VCVideoFormat, interval As Integer, num As Integer) As FFFrame()
        Dim lst As New List(Of FFFrame)
        Dim len = VCUtils.GetDefaultLength(sz, fmt)
        ' Creates num frames, so num 0 gives an empty array; the zero instance makes each frame
        ' free its own memory on dispose.
        For i = 0 To num - 1
            Dim f = vMixCodecLibrary.CreateFFMemoryFrame(sz, fmt)
            Dim ff As New FFFrame(f, interval, IntPtr.Zero)
            lst.Add(ff)
        Next
        Return lst.ToArray
    End Function

    ''' <summary>
    ''' Adds one frame after construction, using whatever size, format and interval are passed.
    ''' </summary>
    Public Sub AddNewFrame(sz As VCSize, fmt As VCVideoFormat, interval As Integer)
        Dim f = vMixCodecLibrary.CreateFFMemoryFrame(sz, fmt)
        Dim ff As New FFFrame(f, interval, IntPtr.Zero)

        AddToPool(ff)
    End Sub
End Class
