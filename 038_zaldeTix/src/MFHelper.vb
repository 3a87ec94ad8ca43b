' Converts between Media Foundation subtype GUIDs and the VC format enums. It also packs and
' unpacks the paired 32-bit values that media types store as single 64-bit attributes, such as
' frame rate, frame size and pixel aspect ratio. The stream and frame code rely on these
' conversions when describing a source's streams.
Imports zaldeTix.MediaFoundation
Imports System.Runtime.InteropServices

Public Class MFHelper
    ''' <summary>
    ''' Any other subtype throws. A file with a video stream in a different codec therefore fails
    ''' while its stream list is being built.
    ''' </summary>
    Public Shared Function GetVCVideoFormatFromSubType(g As Guid) As VCVideoFormat
        Select Case g
            Case MFMediaType.NV12
                Return VCVideoFormat.NV12
            Case MFMediaType.VMX1
                Return VCVideoFormat.VMX1
            Case MFMediaType.H264
                Return VCVideoFormat.H264
            Case MFMediaType.HEVC
                Return VCVideoFormat.HEVC
            Case MFMediaType.AV1
                Return VCVideoFormat.AV1
            Case Else
                Throw New VCException("Video Format not supported.")
        End Select
    End Function

    Public Shared Function GetVCAudioFormatFromSubType(g As Guid) As VCAudioFormat
        Select Case g
            Case MFMediaType.PCM
                ' Every PCM subtype maps to PCM16 here.
                Return VCAudioFormat.PCM16
            Case MFMediaType.Float
                Return VCAudioFormat.Float32
            Case Else
                Throw New VCException("Audio Format not supported.")
        End Select
    End Function

    ''' <summary>
    ''' This mapping differs from the forward one. RGB32, ARGB32, UYVY and YUY2 map only in this
    ''' direction, while AV1 has no case here and throws.
    ''' </summary>
    Public Shared Function GetSubTypeFromVCVideoFormat(v As VCVideoFormat) As Guid
        Select Case v
            Case VCVideoFormat.RGB32
                Return MFMediaType.RGB32
            Case VCVideoFormat.ARGB32
                Return MFMediaType.ARGB32
            Case VCVideoFormat.UYVY
                Return MFMediaType.UYVY
            Case VCVideoFormat.YUY2
                Return MFMediaType.YUY2
            Case VCVideoFormat.NV12
                Return MFMediaType.NV12
            Case VCVideoFormat.H264
                Return MFMediaType.H264
            Case VCVideoFormat.HEVC
                Return MFMediaType.HEVC
            Case VCVideoFormat.VMX1
                Return MFMediaType.VMX1
            Case Else
                Throw New VCException("Video Format not supported.")
        End Select
    End Function

    Public Shared Function U32ToU64(u32high As UInteger, u32low As UInteger) As ULong
        ' The high half goes in the upper 32 bits. For example, high 30 and low 1 give
        ' &H0000001E00000001.
        Return CULng(u32high) << 32 Or CULng(u32low)
    End Function
    ''' <summary>
    ''' interval is an average time per frame in 100-nanosecond units. It is converted to a
    ''' numerator and denominator, which are packed with the numerator in the high half.
    ''' </summary>
    Public Shared Sub SetFrameRate(t As IMFMediaType, interval As Integer)
        Dim u32high As UInteger, u32low As UInteger
        Marshal.ThrowExceptionForHR(MFExtern.MFAverageTimePerFrameToFrameRate(interval, u32high, u32low))
        Marshal.ThrowExceptionForHR(t.SetUINT64(MFAttributesClsid.MF_MT_FRAME_RATE, U32ToU64(u32high, u32low)))
    End Sub

    ''' <summary>
    ''' Returns an average time per frame in 100-nanosecond units, not a rate. For example, a stored
    ''' 30/1 becomes 333333. The result is narrowed from ULong to Integer on return.
    ''' </summary>
    Public Shared Function GetFrameRate(t As IMFMediaType) As Integer
        Dim u64 As ULong = 0
        Marshal.ThrowExceptionForHR(t.GetUINT64(MFAttributesClsid.MF_MT_FRAME_RATE, u64))

        Dim u32high As UInteger = u64 >> 32
        Dim u32low As UInteger = u64 And &HFFFFFFFFUL

        Marshal.ThrowExceptionForHR(MFExtern.MFFrameRateToAverageTimePerFrame(u32high, u32low, u64))

        Return u64
    End Function

    Public Shared Sub SetFrameSize(t As IMFMediaType, w As Integer, h As Integer)
        ' Width goes in the high half and height in the low half. For example, 1920x1080 becomes
        ' (1920 << 32) Or 1080.
        Marshal.ThrowExceptionForHR(t.SetUINT64(MFAttributesClsid.MF_MT_FRAME_SIZE, U32ToU64(CUInt(w), CUInt(h))))
    End Sub

    Public Shared Function GetFrameSize(t As IMFMediaType) As VCSize
        Dim res As Long = 0
        ' If the attribute is absent, res stays 0 and the resulting size is built from 0.
        t.GetUINT64(MFAttributesClsid.MF_MT_FRAME_SIZE, res)
        Return VCSize.FromInt64(res)
    End Function

    ''' <summary>
    ''' Tries the minimum display aperture first, then falls back to the geometric aperture. If
    ''' neither is present, it returns the full frame size at the origin.
    ''' </summary>
    Public Shared Function GetDisplayRectangle(t As IMFMediaType) As VCRectangle
        Dim buffer_length = 0

        ' One call to get the buffer_length
        Dim buffer(4096) As Byte
        Dim hr = t.GetBlob(MFAttributesClsid.MF_MT_MINIMUM_DISPLAY_APERTURE, buffer,
                    buffer.Length, buffer_length)
        If hr <> 0 Then
            hr = t.GetBlob(MFAttributesClsid.MF_MT_GEOMETRIC_APERTURE, buffer,
                    buffer.Length, buffer_length)
        End If

        If hr <> 0 Then
            Return New VCRectangle(0, 0, GetFrameSize(t))
        Else
            ' One more allocation for the actual buffer
            Dim ptr = Marshal.AllocCoTaskMem(buffer_length)

            ' The blob is copied to unmanaged memory so it can be reinterpreted as an MFVideoArea,
            ' and that memory is freed right after.
            Marshal.Copy(buffer, 0, ptr, buffer_length)

            Dim area As MFVideoArea = Marshal.PtrToStructure(ptr, GetType(MFVideoArea))
            Marshal.FreeCoTaskMem(ptr)

            ' Only the integer part of each offset is used, and the fractional part is dropped.
            Return New VCRectangle(area.OffsetX.value, area.OffsetY.value, New VCSize(area.Area.cx, area.Area.cy))
        End If
    End Function

    Public Shared Sub SetPAR(t As IMFMediaType, num As UInteger, den As UInteger)
        ' The numerator goes in the high half and the denominator in the low half, so square
        ' pixels are 1 and 1.
        Marshal.ThrowExceptionForHR(t.SetUINT64(MFAttributesClsid.MF_MT_PIXEL_ASPECT_RATIO, U32ToU64(num, den)))
    End Sub
End Class
