' Shared helpers and small value types for the media pipeline. The helpers convert audio samples
' between interleaved and planar layouts, give per-format row strides and frame sizes, and map
' video formats to Direct3D 9 formats. VCRational converts between a frame rate and a frame
' interval counted in 10,000,000 units per second. VCSize, VCRectangle and VCRational compare
' field by field. VCPacket owns an unmanaged buffer until it is disposed, and VCExceptionEventArgs
' pairs an exception with a source name.
Imports zaldeTix.MediaFoundation
Public Class VCUtils
    ''' <summary>
    ''' Splits interleaved samples that start at srcOffset into one block per channel, with channel
    ''' i occupying dst(i*samples) onward. With channels=2 and samples=3, L0 R0 L1 R1 L2 R2 becomes
    ''' L0 L1 L2 R0 R1 R2. dst must hold samples*channels values, and src must hold srcOffset plus
    ''' that many.
    ''' </summary>
    Public Shared Sub ConvertToPlanar(src() As Single, srcOffset As Integer, dst() As Single, samples As Integer, channels As Integer)
        Dim n As Integer
        n = srcOffset
        For j As Integer = 0 To samples - 1
            For i As Integer = 0 To channels - 1
                dst(samples * i + j) = src(n)
                n += 1
            Next
        Next
    End Sub
    ''' <summary>
    ''' Reverse of ConvertToPlanar, except that the channels arrive as a jagged array, one array per
    ''' channel, and writing always starts at dst(0). dst must hold samplesPerChannel*channels
    ''' values.
    ''' </summary>
    Public Shared Sub ConvertToInterleaved(src As Single()(), dst As Single(), samplesPerChannel As Integer, channels As Integer)
        Dim n As Integer
        n = 0
        For i As Integer = 0 To samplesPerChannel - 1
            For j As Integer = 0 To channels - 1
                dst(n) = src(j)(i)
                n += 1
            Next
        Next
    End Sub
    ''' <summary>
    ''' Bytes per row of the first plane only. For NV12 this is the luma row, so width 1920 gives
    ''' 1920, while UYVY at 1920 gives 3840. Any format not listed throws.
    ''' </summary>
    Public Shared Function GetDefaultStride(width As Integer, fmt As VCVideoFormat) As Integer
        Select Case fmt
            Case VCVideoFormat.RGB32, VCVideoFormat.ARGB32
                GetDefaultStride = width * 4
            Case VCVideoFormat.UYVY, VCVideoFormat.YUY2
                GetDefaultStride = width * 2
            Case VCVideoFormat.NV12
                GetDefaultStride = width
            Case VCVideoFormat.YUV422P10
                GetDefaultStride = width * 2
            Case Else
                Throw New VCException("Video Format not supported")
        End Select
    End Function
    ''' <summary>
    ''' Whole-frame byte count. For NV12 the 1.5 product is converted back to Integer, so 1920x1080
    ''' gives 3,110,400. YUV422P10 uses 4 bytes per pixel, which matches the converter's three-plane
    ''' layout: 2 bytes of Y plus 1 byte each of U and V per pixel.
    ''' </summary>
    Public Shared Function GetDefaultLength(sz As VCSize, fmt As VCVideoFormat) As Integer
        Select Case fmt
            Case VCVideoFormat.RGB32, VCVideoFormat.ARGB32
                GetDefaultLength = sz.Width * sz.Height * 4
            Case VCVideoFormat.UYVY, VCVideoFormat.YUY2
                GetDefaultLength = sz.Width * sz.Height * 2
            Case VCVideoFormat.NV12
                GetDefaultLength = sz.Width * sz.Height * 1.5
            Case VCVideoFormat.YUV422P10
                GetDefaultLength = sz.Width * sz.Height * 4
            Case Else
                Throw New VCException("Video Format not supported: " & fmt.ToString)
        End Select
    End Function
    ''' <summary>
    ''' RGB formats map to named D3D9 constants. The YUV formats use their FourCC code as the
    ''' D3DFORMAT value, and YUV422P10 has no mapping, so it throws.
    ''' </summary>
    Public Shared Function GetD3D9FormatFromVCFormat(fmt As VCVideoFormat) As D3DFORMAT
        Select Case fmt
            Case VCVideoFormat.ARGB32
                GetD3D9FormatFromVCFormat = D3DFORMAT.D3DFMT_A8R8G8B8
            Case VCVideoFormat.RGB32
                GetD3D9FormatFromVCFormat = D3DFORMAT.D3DFMT_X8R8G8B8
            Case VCVideoFormat.UYVY
                GetD3D9FormatFromVCFormat = New FourCC("UYVY").ToInt32
            Case VCVideoFormat.YUY2
                GetD3D9FormatFromVCFormat = New FourCC("YUY2").ToInt32
            Case VCVideoFormat.NV12
                GetD3D9FormatFromVCFormat = New FourCC("NV12").ToInt32
            Case Else
                Throw New VCException("Format not supported by D3D9: " & fmt.ToString)
        End Select

    End Function
    Public Shared Function GetKeyFrameIntervalFromSeconds(fr As Integer, seconds As Integer) As Integer
        ' Computed in Single and rounded on conversion to Integer. For fr=25 and seconds=2 this
        ' gives 400000 * 2 = 800000.
        Return 10000000.0F / fr * seconds
    End Function
End Class


Public Structure VCSize
    Public Width As Integer
    Public Height As Integer
    Public Sub New(w As Integer, h As Integer)
        Width = w
        Height = h
    End Sub

    ''' <summary>
    ''' Width comes from the upper 32 bits and height from the low 16 bits only. For example,
    ''' &amp;H0000078000000438 gives width 1920 and height 1080.
    ''' </summary>
    Public Shared Function FromInt64(v As Long) As VCSize
        Dim sz As VCSize = New VCSize
        sz.Width = v >> 32
        sz.Height = v And &HFFFF
        Return sz
    End Function
    ''' <summary>
    ''' Equal only when both Width and Height match. The &lt;&gt; operator is defined as the
    ''' negation of this operator.
    ''' </summary>
    Public Shared Operator =(x As VCSize, y As VCSize) As Boolean
        If x.Width = y.Width AndAlso x.Height = y.Height Then Return True
        Return False
    End Operator
    Public Shared Operator <>(x As VCSize, y As VCSize) As Boolean
        If x = y Then Return False
        Return True
    End Operator
    Public Overrides Function ToString() As String
        Return "{" & Width & "," & Height & "}"
    End Function
End Structure

Public Structure VCRectangle
    Public X As Integer
    Public Y As Integer
    Public Width As Integer
    Public Height As Integer
    ''' <summary>
    ''' Takes the position separately and copies width and height from the size.
    ''' </summary>
    Public Sub New(xx As Integer, yy As Integer, sz As VCSize)
        X = xx
        Y = yy
        Width = sz.Width
        Height = sz.Height
    End Sub
    Public Shared Operator =(x As VCRectangle, y As VCRectangle) As Boolean
        If x.Width = y.Width AndAlso x.Height = y.Height AndAlso x.X = y.X AndAlso x.Y = y.Y Then Return True
        Return False
    End Operator
    Public Shared Operator <>(x As VCRectangle, y As VCRectangle) As Boolean
        If x = y Then Return False
        Return True
    End Operator
    Public Overrides Function ToString() As String
        Return "{" & X & "," & Y & "," & Width & "," & Height & "}"
    End Function
End Structure


''' <summary>
''' Used in two orientations. ToInterval reads num/den as frames per second, while FromInterval
''' returns num/den as seconds per frame, which the converter hands to the encoder as its time base.
''' </summary>
Public Structure VCRational
    Public num As Integer
    Public den As Integer
    Public Sub New(n As Integer, d As Integer)
        num = n
        den = d
    End Sub
    Public Overrides Function ToString() As String
        Return num.ToString & "/" & den.ToString
    End Function
    ''' <summary>
    ''' Returns the frame duration in 10,000,000 units per second. A zero numerator throws before
    ''' any division.
    ''' </summary>
    Public Function ToInterval() As Integer
        If num = 0 Then Throw New VCException("Invalid Frame Rate: " & ToString())
        ' The three 1001-based rates return fixed intervals instead of the rounded formula result.
        If den = 1001 Then
            Select Case num
                Case 30000
                    Return 333667
                Case 24000
                    Return 417083
                Case 60000
                    Return 166833
            End Select
        End If
        ' The multiplication is done in Long so den*10,000,000 cannot overflow Integer. For 25/1
        ' the result is 400000.
        Return CLng(den * 10000000L / num)
    End Function
    ''' <summary>
    ''' The three fixed intervals map back exactly to their 1001-based time bases, and any interval
    ''' of zero or below throws.
    ''' </summary>
    Public Shared Function FromInterval(interval As Integer) As VCRational
        If interval <= 0 Then Throw New VCException("Invalid Interval")

        Select Case interval
            Case 166833
                Return New VCRational(1001, 60000)
            Case 333667
                Return New VCRational(1001, 30000)
            Case 417083
                Return New VCRational(1001, 24000)
        End Select

        ' For a whole rate, interval 400000 gives rate 25 and returns 1/25. Otherwise the rate is
        ' rounded to t and scaled by 1000. Interval 350000 gives rate about 28.571 and t=29, so
        ' den=29000 and num=29000/28.571, about 1015, which returns 1015/29000.
        Dim rate As Single = 10000000.0F / interval
        Dim t As Integer = Math.Round(rate, 0, MidpointRounding.ToEven)
        If rate = t Then Return New VCRational(1, t)
        Dim den As Integer = t * 1000
        Dim num As Integer = den / rate
        Return New VCRational(num, den)
    End Function
End Structure


Public Class VCExceptionEventArgs
    Inherits EventArgs
    Private m_Exception As Exception
    Private m_Source As String
    Public Sub New(ex As Exception, source As String)
        m_Exception = ex
        m_Source = source
    End Sub
    Public ReadOnly Property Exception As Exception
        Get
            Return m_Exception
        End Get
    End Property
    Public ReadOnly Property Source As String
        Get
            Return m_Source
        End Get
    End Property
End Class

''' <summary>
''' Holds one compressed packet in unmanaged memory that it allocates itself, plus its stream index,
''' flags and timestamps.
''' </summary>
Public Class VCPacket
    Inherits VCBase
    Private m_StreamIndex As Integer
    Private m_Buffer As IntPtr
    Private m_Length As Integer
    Private m_Flags As Integer
    Private m_PTS As Long
    Private m_DTS As Long
    Public Const PACKET_EXTRA_LENGTH As Integer = 64
    Public Sub New(strIdx As Integer, bufLen As Integer, flags As Integer, lPts As Long, lDts As Long)
        m_StreamIndex = strIdx
        ' PACKET_EXTRA_LENGTH bytes are allocated past bufLen, but Length still reports only
        ' bufLen.
        m_Buffer = Runtime.InteropServices.Marshal.AllocHGlobal(bufLen + PACKET_EXTRA_LENGTH)
        m_Length = bufLen
        m_Flags = flags
        m_PTS = lPts
        m_DTS = lDts
    End Sub
    Protected Overrides Sub DisposeInternal()
        ' The buffer is released here, so Buffer must not be used after the packet is disposed.
        If m_Buffer <> Nothing Then Runtime.InteropServices.Marshal.FreeHGlobal(m_Buffer)
        MyBase.DisposeInternal()
    End Sub
    Public ReadOnly Property StreamIndex As Integer
        Get
            Return m_StreamIndex
        End Get
    End Property
    Public ReadOnly Property Buffer As IntPtr
        Get
            Return m_Buffer
        End Get
    End Property
    Public ReadOnly Property Length As Integer
        Get
            Return m_Length
        End Get
    End Property
    Public ReadOnly Property Flags As Integer
        Get
            Return m_Flags
        End Get
    End Property
    Public ReadOnly Property PTS As Long
        Get
            Return m_PTS
        End Get
    End Property
    Public ReadOnly Property DTS As Long
        Get
            Return m_DTS
        End Get
    End Property
End Class


Public Class VCLock

End Class
