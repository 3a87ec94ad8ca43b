' Encodes uncompressed UYVY or YUY2 video into MJPEG as a COM-registered DirectX Media Object with
' one input and one output stream, and reports and stores a JPEG quality through
' IAMVideoCompression. SetInputType must come first: it builds the JPEGEncoder from the input
' VideoInfoHeader, and SetOutputType then accepts only an MJPG format whose size and frame time
' match that encoder. During streaming, ProcessInput converts each frame to YUY2 into an encoder
' buffer pair and starts encoding, while ProcessOutput reads finished pairs back, fills the
' caller's buffer and timestamps, and returns the pair. Both sides share m_MJPEG, m_Discontinuity
' and m_ErrorState.
Imports System
Imports System.Collections.Generic
Imports System.Drawing
Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports DirectShowLib.DMO
Imports System.Text
Imports System.Threading
Imports Microsoft.Win32


''' <summary>
''' Every method that takes a stream index answers DMO_E_INVALIDSTREAMINDEX for an index above 0, so
''' only stream 0 is served on each side.
''' </summary>
<ComVisible(True)> _
<ClassInterface(ClassInterfaceType.None), Guid("FE16B88E-E919-4042-9200-0937BCB9522B")> _
Public Class MJPEGDMO
    Implements IMediaObject
    Implements IDisposable
    Implements DirectShowLib.IAMVideoCompression
    ' /// Some interesting return codes.  See MediaError.h
    ' /// for a complete list.
    Const E_INVALIDARG As Integer = &H80070057

    ''' <summary>
    ''' ProcessInput and ProcessOutput return this when a streaming step fails, and ProcessInput
    ''' also returns it for every frame while m_ErrorState is set.
    ''' </summary>
    Const E_FAIL As Integer = &H80004005

    ''' <summary>
    ''' ProcessOutput returns this success code when no encoded frame was ready and the output
    ''' buffer was set to zero length.
    ''' </summary>
    Const S_FALSE As Integer = &H0001

    ''' <summary>
    ''' Returned by OverrideKeyFrame and OverrideFrameSize.
    ''' </summary>
    Const E_NotImplemented As Integer = &H80004001

    ' These input types will be tried/shown in this order
    Private m_InputTypes() As Guid

    ' Currently selected input format
    Private m_InputFormat As VideoInfoHeader

    ' Guid of currently selected input type.
    ' Guid.Empty isn't valid.
    Private m_InputType As Guid

    ''' <summary>
    ''' FourCC of the output: the ASCII bytes of "MJPG" read as one Int32 by BitConverter, written
    ''' into BmiHeader.Compression of the format that GetOutputType builds.
    ''' </summary>
    Private m_OutputFourCC As Integer

    ' Currently selected output type
    Private m_OutputType As Guid

    ' MJPEGDMO sets this true if something fails during
    ' streaming so we can distinguish between user-induced
    ' eof and error-induced eof.
    Private m_ErrorState As Boolean

    ''' <summary>
    ''' Encoder for the current input type. It is Nothing until SetInputType succeeds without
    ''' TestOnly, and it goes back to Nothing on a Clear of the input type or on Dispose.
    ''' GetOutputSizeInfo, ProcessInput, ProcessOutput and SetOutputType return DMO_E_TYPE_NOT_SET
    ''' while it is Nothing.
    ''' </summary>
    Private m_MJPEG As JPEGEncoder

    ' Set by Discontinuity(), cleared by the next ProcessOutput
    Private m_Discontinuity As Boolean

    ' this records the maximum frame queue length
    Private m_QueueLength As Integer

    ' Currently selected output format
    Private m_OutputFormat As VideoInfoHeader

    ''' <summary>
    ''' VideoInfoHeader2 form of the accepted output format, set when SetOutputType accepts a
    ''' FormatType.VideoInfo2 type; GetOutputType uses it only when m_OutputFormat is Nothing.
    ''' </summary>
    Private m_OutputFormat2 As VideoInfoHeader2

    ''' <summary>
    ''' Sets the fixed type lists and loads the stored quality. The registry holds a percentage, so
    ''' a stored 75 becomes an m_Quality of 0.75; with no stored value the default of 0.9 is used.
    ''' </summary>
    Public Sub New()
        m_InputTypes = New Guid() {MediaSubType.UYVY, MediaSubType.YUY2}
        m_OutputType = MediaSubType.MJPG
        m_OutputFourCC = BitConverter.ToInt32(Encoding.ASCII.GetBytes("MJPG"), 0)
        ' Two frames in flight, as GetInputStatus reports; the encoder's third pair is spare.
        m_QueueLength = 2
        ' put_Quality saves the percentage.
        Dim q As Object = Registry.GetValue("HKEY_CURRENT_USER\Software\calneRel", "MJPEGQuality", Nothing)
        If q IsNot Nothing Then
            m_Quality = CDbl(q) / 100
        Else
            m_Quality = DEFAULT_QUALITY
        End If
    End Sub

    ''' <summary>
    ''' No resources are allocated here, because the encoder and its buffers are created in
    ''' SetInputType; this method and FreeStreamingResources only report success.
    ''' </summary>
    Public Function AllocateStreamingResources() As Integer Implements IMediaObject.AllocateStreamingResources

        Return S_OK

    End Function

    ''' <summary>
    ''' Only records the flag. The next ProcessOutput uses it to wait for queued frames instead of
    ''' returning early, and then clears it.
    ''' </summary>
    Public Function Discontinuity(ByVal dwInputStreamIndex As Integer) As Integer Implements IMediaObject.Discontinuity
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        m_Discontinuity = True

        Return S_OK

    End Function

    ''' <summary>
    ''' Returns S_OK without touching the encoder or its queued frames.
    ''' </summary>
    Public Function Flush() As Integer Implements IMediaObject.Flush

        Return S_OK

    End Function

    Public Function FreeStreamingResources() As Integer Implements IMediaObject.FreeStreamingResources

        Return S_OK

    End Function

    ''' <summary>
    ''' For stream 0 this returns DMO_E_TYPE_NOT_SET whether or not an input type is set, and pmt is
    ''' not filled.
    ''' </summary>
    Public Function GetInputCurrentType(ByVal dwInputStreamIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType) As Integer Implements IMediaObject.GetInputCurrentType

        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        Return DMO_E_TYPE_NOT_SET

    End Function


    ''' <summary>
    ''' Reports zero latency for stream 0.
    ''' </summary>
    Public Function GetInputMaxLatency(ByVal dwInputStreamIndex As Integer, ByRef prtMaxLatency As Long) As Integer Implements IMediaObject.GetInputMaxLatency
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        prtMaxLatency = 0

        Return S_OK

    End Function

    ''' <summary>
    ''' Until an encoder exists, both the size and the lookahead are 0. With an encoder, the size is
    ''' its output length and the lookahead covers m_QueueLength such buffers; for example, a length
    ''' of 100,000 bytes with the queue of 2 gives 200,000.
    ''' </summary>
    Public Function GetInputSizeInfo(ByVal dwInputStreamIndex As Integer, ByRef pcbSize As Integer, ByRef pcbMaxLookahead As Integer, ByRef pcbAlignment As Integer) As Integer Implements IMediaObject.GetInputSizeInfo
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        pcbSize = 0
        pcbMaxLookahead = 0

        ' cbSize is the size of each input buffer
        If m_MJPEG IsNot Nothing Then
            pcbSize = m_MJPEG.GetOutputLength()
            pcbMaxLookahead = pcbSize * m_QueueLength
        End If

        pcbAlignment = 1

        Return S_OK
    End Function

    ''' <summary>
    ''' AcceptData is set while fewer than two frames are pending, which matches the m_QueueLength
    ''' of 2 that ProcessInput enforces; with two or more pending, this method does not set it. With
    ''' no encoder it also reports AcceptData, and ProcessInput then answers DMO_E_TYPE_NOT_SET.
    ''' </summary>
    Public Function GetInputStatus(ByVal dwInputStreamIndex As Integer, ByRef dwFlags As DMOInputStatusFlags) As Integer Implements IMediaObject.GetInputStatus
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        If m_MJPEG Is Nothing OrElse m_MJPEG.Pending < 2 Then
            dwFlags = DMOInputStatusFlags.AcceptData
        End If

        Return S_OK
    End Function

    ''' <summary>
    ''' Declares whole, fixed-size samples, one per buffer, which matches ProcessInput copying a
    ''' full frame out of each buffer in one call.
    ''' </summary>
    Public Function GetInputStreamInfo(ByVal dwInputStreamIndex As Integer, ByRef pdwFlags As DMOInputStreamInfo) As Integer Implements IMediaObject.GetInputStreamInfo
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        pdwFlags = DMOInputStreamInfo.WholeSamples _
        Or DMOInputStreamInfo.SingleSamplePerBuffer _
        Or DMOInputStreamInfo.FixedSampleSize _
        Or DMOInputStreamInfo.HoldsBuffers

        Return S_OK
    End Function

    ''' <summary>
    ''' Enumerates m_InputTypes by index: 0 gives UYVY, 1 gives YUY2, 2 or more gives
    ''' DMO_E_NO_MORE_ITEMS, and a negative index gets E_INVALIDARG.
    ''' </summary>
    Public Function GetInputType(ByVal dwInputStreamIndex As Integer, ByVal dwTypeIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType) As Integer Implements IMediaObject.GetInputType
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        If dwTypeIndex >= m_InputTypes.Length Then
            Return DMO_E_NO_MORE_ITEMS
        End If

        If dwTypeIndex < 0 Then
            Return E_INVALIDARG
        End If
        Dim subtypeGUID As Guid = m_InputTypes(dwTypeIndex)

        ' if they passed in NULL for the output argument, then they are
        ' just asking if the index is valid, not requesting the type
        If pmt Is Nothing Then
            Return S_OK
        End If

        ' Fill in the return structure
        ' Type, SubType, and FormatType are all that the DMO could possibly
        ' know about what is expected.  Leave UserData, FormatSize, FormatPtr
        ' alone.
        pmt.majorType = MediaType.Video
        pmt.subType = subtypeGUID
        pmt.sampleSize = 1
        ' No format block is offered here, so the width, height and frame time come from the
        ' VideoInfoHeader that the caller later passes to SetInputType.
        pmt.formatType = FormatType.None
        pmt.fixedSizeSamples = True
        pmt.temporalCompression = False

        Return S_OK
    End Function

    ''' <summary>
    ''' Like GetInputCurrentType, stream 0 answers DMO_E_TYPE_NOT_SET whatever SetOutputType stored.
    ''' </summary>
    Public Function GetOutputCurrentType(ByVal dwOutputStreamIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType) As Integer Implements IMediaObject.GetOutputCurrentType
        If dwOutputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        Return DMO_E_TYPE_NOT_SET
    End Function


    ''' <summary>
    ''' Each output buffer must hold the encoder's output length in bytes; before SetInputType
    ''' creates an encoder there is no size to give.
    ''' </summary>
    Public Function GetOutputSizeInfo(ByVal dwOutputStreamIndex As Integer, ByRef pcbSize As Integer, ByRef pcbAlignment As Integer) As Integer Implements IMediaObject.GetOutputSizeInfo
        If dwOutputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        If m_MJPEG Is Nothing Then
            Return DMO_E_TYPE_NOT_SET
        End If

        pcbSize = m_MJPEG.GetOutputLength()
        pcbAlignment = 1
        Return S_OK
    End Function

    ''' <summary>
    ''' Unlike the input side there is no HoldsBuffers flag, because ProcessOutput writes into the
    ''' caller's buffer and keeps no reference to it.
    ''' </summary>
    Public Function GetOutputStreamInfo(ByVal dwOutputStreamIndex As Integer, ByRef pdwFlags As DMOOutputStreamInfo) As Integer Implements IMediaObject.GetOutputStreamInfo
        If dwOutputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        pdwFlags = DMOOutputStreamInfo.FixedSampleSize Or _
        DMOOutputStreamInfo.WholeSamples Or _
        DMOOutputStreamInfo.SingleSamplePerBuffer

        Return S_OK
    End Function

    ''' <summary>
    ''' Offers exactly one type, MJPG at index 0. An index of 1 or more gives DMO_E_NO_MORE_ITEMS,
    ''' and a negative index gives E_INVALIDARG.
    ''' </summary>
    Public Function GetOutputType(ByVal dwOutputStreamIndex As Integer, ByVal dwTypeIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType) As Integer Implements IMediaObject.GetOutputType
        If dwOutputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        If dwTypeIndex > 0 Then
            Return DMO_E_NO_MORE_ITEMS
        End If

        If dwTypeIndex < 0 Then
            Return E_INVALIDARG
        End If

        If m_OutputType = Guid.Empty Then
            Return DMO_E_NO_MORE_ITEMS
        End If

        ' if they passed in NULL for the output argument, then they are
        ' just asking if the index is valid, not requesting the type
        If pmt Is Nothing Then
            Return S_OK
        End If

        ' Fill in the return structure
        pmt.majorType = MediaType.Video
        pmt.subType = m_OutputType
        pmt.sampleSize = 1

        ' The format block prefers an accepted VideoInfoHeader, then an accepted VideoInfoHeader2,
        ' and otherwise is built from the input format. It is allocated with AllocCoTaskMem and
        ' handed to the caller through pmt, which owns it from then on.
        If m_OutputFormat IsNot Nothing Then
            pmt.formatType = FormatType.VideoInfo
            pmt.formatSize = Marshal.SizeOf(m_OutputFormat)
            pmt.formatPtr = Marshal.AllocCoTaskMem(pmt.formatSize)
            Marshal.StructureToPtr(m_OutputFormat, pmt.formatPtr, False)
        ElseIf m_OutputFormat2 IsNot Nothing Then
            pmt.formatType = FormatType.VideoInfo2
            pmt.formatSize = Marshal.SizeOf(m_OutputFormat2)
            pmt.formatPtr = Marshal.AllocCoTaskMem(pmt.formatSize)
            Marshal.StructureToPtr(m_OutputFormat2, pmt.formatPtr, False)
        Else
            ' Without an input format, the width and height stay 0 and the frame time falls back
            ' to 400000.
            Dim v As New VideoInfoHeader
            If m_InputFormat IsNot Nothing Then
                v.AvgTimePerFrame = m_InputFormat.AvgTimePerFrame
            Else
                v.AvgTimePerFrame = 400000
            End If

            v.BmiHeader = New BitmapInfoHeader
            With v.BmiHeader
                .Size = Marshal.SizeOf(v.BmiHeader)
                If m_InputFormat IsNot Nothing Then
                    .Width = m_InputFormat.BmiHeader.Width
                    .Height = m_InputFormat.BmiHeader.Height
                End If
                .Compression = m_OutputFourCC
                .Planes = 1
                .BitCount = 24
                ' ImageSize is width x height x 3 bytes at 24 bits; for example, 640 x 480 gives
                ' 921,600. It is 0 before an input format exists.
                .ImageSize = CType(.Width * .Height * (.BitCount / 8), Integer)
            End With
            pmt.formatType = FormatType.VideoInfo
            pmt.formatSize = Marshal.SizeOf(v)
            pmt.formatPtr = Marshal.AllocCoTaskMem(pmt.formatSize)
            Marshal.StructureToPtr(v, pmt.formatPtr, False)
        End If

        ' Marked variable-size, since the length that ProcessOutput sets is the encoded length of
        ' each frame.
        pmt.fixedSizeSamples = False
        pmt.temporalCompression = False

        Return S_OK
    End Function

    Public Function GetStreamCount(ByRef pcInputStreams As Integer, ByRef pcOutputStreams As Integer) As Integer Implements IMediaObject.GetStreamCount
        pcInputStreams = 1
        pcOutputStreams = 1

        Return S_OK
    End Function

    Public Function Lock(ByVal bLock As Boolean) As Integer Implements IMediaObject.Lock
        ' Return an error if this object doesn't "grab a lock" for streaming
        Return S_OK
    End Function


    ''' <summary>
    ''' Takes one uncompressed frame. It refuses the frame when no encoder exists, when
    ''' m_QueueLength frames are already pending (DMO_E_NOTACCEPTING, so the caller drains with
    ''' ProcessOutput first), or after ProcessOutput has set m_ErrorState. Otherwise it copies the
    ''' frame as YUY2 into a free encoder buffer pair, stores the flags and times on the pair for
    ''' ProcessOutput, and starts encoding. The input buffer is released both when the frame is
    ''' refused and after it is copied.
    ''' </summary>
    Public Function ProcessInput(ByVal dwInputStreamIndex As Integer, ByVal pBuffer As DirectShowLib.DMO.IMediaBuffer, ByVal dwFlags As DirectShowLib.DMO.DMOInputDataBuffer, ByVal rtTimestamp As Long, ByVal rtTimelength As Long) As Integer Implements IMediaObject.ProcessInput

        Dim hr As Integer = S_OK

        If dwInputStreamIndex > 0 Then
            hr = DMO_E_INVALIDSTREAMINDEX
        ElseIf m_MJPEG Is Nothing Then
            hr = DMO_E_TYPE_NOT_SET
        ElseIf m_MJPEG.Pending >= m_QueueLength Then
            hr = DMO_E_NOTACCEPTING
        ElseIf m_ErrorState Then
            hr = E_FAIL
        End If

        ' Get the input frame
        If hr = S_OK Then
            Dim pData As IntPtr = IntPtr.Zero
            Dim nLen As Integer = 0
            hr = pBuffer.GetBufferAndLength(pData, nLen)
            If hr = S_OK Then
                Try
                    ' When GetBuffer returns Nothing, the frame is dropped with E_FAIL.
                    Dim MBP As JPEGBufferPair = m_MJPEG.GetBuffer()
                    If MBP IsNot Nothing Then

                        ' Offset and length are zeroed before encoding, because ProcessOutput
                        ' later takes DataLength as the size of the encoded frame.
                        MBP.Buffer.Buffer.DataOffset = 0
                        MBP.Buffer.Buffer.DataLength = 0

                        ' convert buffer to YUY2
                        If (m_InputType = MediaSubType.YUY2) Then
                            calneRelNative.YUY2Full(pData, MBP.Surface.Data, nLen)
                        Else
                            calneRelNative.UYVYtoYUY2Full(pData, MBP.Surface.Data, nLen)
                        End If

                        ' flags/timestamp are passed through
                        MBP.Flags = dwFlags
                        MBP.rtTimestamp = rtTimestamp
                        MBP.rtTimelength = rtTimelength
                        ' A False from Encode turns into E_FAIL for this call.
                        If Not m_MJPEG.Encode(MBP) Then
                            hr = E_FAIL
                        End If
                    Else
                        hr = E_FAIL
                    End If
                Catch ex As Exception
                    hr = E_FAIL
                Finally
                    ' Morally equivalent to pBuffer.Release()
                    _Release(pBuffer)
                End Try
            End If
        Else
            ' Morally equivalent to pBuffer.Release()
            _Release(pBuffer)
        End If

        Return hr

    End Function
    ''' <summary>
    ''' Drops this object's COM reference to the buffer; a Nothing buffer is ignored.
    ''' </summary>
    Private Sub _Release(ByVal [buffer] As [Object])
        If [buffer] IsNot Nothing Then
            Marshal.ReleaseComObject([buffer])
        End If
    End Sub


    ''' <summary>
    ''' Returns at most one encoded frame per call, in pOutputBuffers(0). If frames are pending, it
    ''' reads one, and it keeps polling while the queue is full, or while a discontinuity is flagged
    ''' and frames remain, so those cases wait for a frame. With no frame it sets the output length
    ''' to 0 and returns S_FALSE; any exception sets m_ErrorState and returns E_FAIL.
    ''' </summary>
    Public Function ProcessOutput(ByVal dwFlags As DMOProcessOutput, ByVal cOutputBufferCount As Integer, ByVal pOutputBuffers() As DMOOutputDataBuffer, ByRef pdwStatus As Integer) As Integer Implements IMediaObject.ProcessOutput

        ' Assume S_OK
        Dim hr As Integer = S_OK

        ' Only 0 or 1 output buffers are allowed, since there is one output stream.
        If cOutputBufferCount < 0 Or cOutputBufferCount > 1 Then
            hr = E_INVALIDARG
        ElseIf m_MJPEG Is Nothing Then
            hr = DMO_E_TYPE_NOT_SET
        End If

        If hr = S_OK Then
            Dim pData As IntPtr = IntPtr.Zero
            Dim nLen As Integer = 0

            hr = MediaBufferNative.GetBufferAndLength(pOutputBuffers(0).pBuffer, pData, nLen)
            If hr = S_OK Then
                Try
                    Dim MBP As JPEGBufferPair = Nothing

                    If (m_MJPEG.Pending > 0) Then
                        Do
                            MBP = m_MJPEG.Read()
                            If MBP IsNot Nothing Then Exit Do

                            ' Example with m_QueueLength 2 and no discontinuity: with Pending 1
                            ' and no finished frame the loop exits at once, but with Pending 2 it
                            ' loops until Read returns a pair. With a discontinuity, Pending 1
                            ' keeps it looping until the frame arrives or Pending drops to 0.
                            If (Not m_Discontinuity Or m_MJPEG.Pending = 0) AndAlso m_MJPEG.Pending < m_QueueLength Then Exit Do
                        Loop
                    End If
                    ' The discontinuity affects only this one call, whether or not a frame was
                    ' found.
                    m_Discontinuity = False

                    If MBP IsNot Nothing Then
                        Try
                            With pOutputBuffers(0)
                                .dwStatus = 0
                                ' Only times that the input flagged as valid are copied. A missing
                                ' timestamp is sent as Long.MaxValue and a missing length as -1,
                                ' with the matching status bit left clear.
                                If (MBP.Flags And CInt(DMOInputDataBuffer.Time)) = CInt(DMOInputDataBuffer.Time) Then
                                    .dwStatus = .dwStatus Or DMOOutputDataBufferFlags.Time
                                    .rtTimestamp = MBP.rtTimestamp
                                Else
                                    .rtTimestamp = Long.MaxValue
                                End If

                                If (MBP.Flags And CInt(DMOInputDataBuffer.TimeLength)) = CInt(DMOInputDataBuffer.TimeLength) Then
                                    .dwStatus = .dwStatus Or DMOOutputDataBufferFlags.TimeLength
                                    .rtTimelength = MBP.rtTimelength
                                Else
                                    .rtTimelength = -1
                                End If

                                ' FixMJPEGHeaders gets the encoded bytes, the caller's buffer and
                                ' the encoded length, and the output buffer's length is then set
                                ' to that same DataLength.
                                calneRelNative.FixMJPEGHeaders(MBP.Buffer.Buffer.Data, pData, MBP.Buffer.Buffer.DataLength)

                                hr = MediaBufferNative.SetLength(.pBuffer, CInt(MBP.Buffer.Buffer.DataLength))
                            End With
                        Finally
                            ' The pair goes back to the encoder even if the header step or
                            ' SetLength throws, so the encoder does not lose it.
                            m_MJPEG.ReturnBuffer(MBP)
                        End Try
                    Else
                        hr = MediaBufferNative.SetLength(pOutputBuffers(0).pBuffer, 0)
                        ' An empty output buffer reports S_FALSE, telling the caller that no frame
                        ' was produced.
                        hr = S_FALSE
                    End If
                Catch ex As Exception
                    ' m_ErrorState stays set until a later SetInputType without TestOnly clears
                    ' it, and ProcessInput refuses frames with E_FAIL until then.
                    m_ErrorState = True
                    hr = E_FAIL
                End Try
            End If
        End If


        ' pdwStatus is reported as 0 on every path.
        pdwStatus = 0
        Return hr
    End Function


    ''' <summary>
    ''' The requested latency is accepted for stream 0 but not stored.
    ''' </summary>
    Public Function SetInputMaxLatency(ByVal dwInputStreamIndex As Integer, ByVal rtMaxLatency As Long) As Integer Implements IMediaObject.SetInputMaxLatency
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        Return S_OK
    End Function


    ''' <summary>
    ''' A Clear disposes the encoder and forgets the input type. Otherwise the type must be video,
    ''' must be one of m_InputTypes and must carry a VideoInfoHeader. Building a JPEGEncoder from
    ''' its width, height, frame time and quality is the real check: if the constructor throws, the
    ''' type is refused with DMO_E_TYPE_NOT_ACCEPTED.
    ''' </summary>
    Public Function SetInputType(ByVal dwInputStreamIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType, ByVal dwFlags As DirectShowLib.DMO.DMOSetType) As Integer Implements IMediaObject.SetInputType
        If dwInputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        ' If dwFlags contains DMO_SET_TYPE_CLEAR, then pmt is allowed to be NULL,
        ' otherwise pmt must be valid.

        If dwFlags = DMOSetType.Clear Then
            _ClearMJPEG()
            m_InputType = Guid.Empty
            Return S_OK
        End If

        If m_OutputType = Guid.Empty Then
            Return DMO_E_TYPE_NOT_ACCEPTED
        End If

        If pmt Is Nothing Then
            Return E_INVALIDARG
        End If

        Dim hr As Integer
        If pmt.majorType = MediaType.Video Then
            For Each subtype As Guid In m_InputTypes
                If subtype = pmt.subType Then
                    ' Can only handle VideoInfo
                    If pmt.formatType <> FormatType.VideoInfo Then
                        ' A matching subtype with any other format block ends the search and falls
                        ' through to DMO_E_TYPE_NOT_ACCEPTED.
                        Exit For
                    End If

                    ' OK, good - we can accept this now.
                    Dim videoInfo As VideoInfoHeader = CType(Marshal.PtrToStructure(pmt.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)
                    Try
                        ' A TestOnly query only opens and closes an encoder for the type; the
                        ' live encoder, its queued frames and the error flag stay as they are.
                        If (dwFlags <> DMOSetType.TestOnly) Then
                            _ClearMJPEG()
                            ' Quality goes to the encoder as a percentage, so an m_Quality of 0.9
                            ' gives 90. AvgTimePerFrame is narrowed with CInt, which throws for
                            ' values outside the Integer range, and the type is then refused.
                            m_MJPEG = New JPEGEncoder(New Size(videoInfo.BmiHeader.Width, _
                            videoInfo.BmiHeader.Height), _
                            CInt(videoInfo.AvgTimePerFrame), _
                            CInt(Me.m_Quality * 100))
                            m_InputType = pmt.subType
                            m_InputFormat = videoInfo
                            ' A newly accepted type clears any earlier streaming failure.
                            m_ErrorState = False
                        Else
                            Call New JPEGEncoder(New Size(videoInfo.BmiHeader.Width, videoInfo.BmiHeader.Height), CInt(videoInfo.AvgTimePerFrame), CInt(Me.m_Quality * 100)).Dispose()
                        End If
                        hr = S_OK
                    Catch ex As Exception
                        hr = DMO_E_TYPE_NOT_ACCEPTED
                    End Try
                    Return hr
                End If
            Next
        End If

        Return DMO_E_TYPE_NOT_ACCEPTED

    End Function
    ''' <summary>
    ''' Disposes the current encoder and drops the reference to it; with no encoder it does nothing.
    ''' </summary>
    Private Sub _ClearMJPEG()
        If (m_MJPEG IsNot Nothing) Then
            m_MJPEG.Dispose()
            m_MJPEG = Nothing
        End If
    End Sub

    ''' <summary>
    ''' A Clear forgets both accepted formats. Otherwise the input type and the encoder must exist,
    ''' the subtype must be MJPG and not one of the input types, and the format's width, height,
    ''' frame time and 24-bit depth must equal what the encoder produces. TestOnly checks without
    ''' storing anything.
    ''' </summary>
    Public Function SetOutputType(ByVal dwOutputStreamIndex As Integer, ByVal pmt As DirectShowLib.AMMediaType, ByVal dwFlags As DirectShowLib.DMO.DMOSetType) As Integer Implements IMediaObject.SetOutputType
        If dwOutputStreamIndex > 0 Then
            Return DMO_E_INVALIDSTREAMINDEX
        End If

        ' If dwFlags contains DMO_SET_TYPE_CLEAR, then pmt is allowed to be NULL,
        ' otherwise pmt must be valid.

        If dwFlags = DMOSetType.Clear Then
            m_OutputFormat = Nothing
            m_OutputFormat2 = Nothing
            Return S_OK
        End If

        If m_InputType = Guid.Empty Then
            Return DMO_E_TYPE_NOT_SET
        End If

        If m_MJPEG Is Nothing Then
            Return DMO_E_TYPE_NOT_SET
        End If

        If pmt Is Nothing Then
            Return E_INVALIDARG
        End If

        If pmt.majorType = MediaType.Video Then
            ' Must be MJPEG
            If pmt.subType = m_OutputType Then
                ' Make sure it isn't one of our candidate
                ' input types.
                For Each subtype As Guid In m_InputTypes
                    If subtype = pmt.subType Then
                        Return DMO_E_TYPE_NOT_ACCEPTED
                    End If
                Next

                If pmt.formatType = FormatType.VideoInfo Then
                    Dim videoInfo As VideoInfoHeader = CType(Marshal.PtrToStructure(pmt.formatPtr, GetType(VideoInfoHeader)), VideoInfoHeader)

                    ' Is the output format consistent with what our encoder would
                    ' produce right now?
                    Dim outputSize As Size = m_MJPEG.GetOutputSize()

                    ' should always be MJPEG due to check above
                    If videoInfo.BmiHeader.Width = outputSize.Width _
                        And videoInfo.BmiHeader.Height = outputSize.Height _
                        And videoInfo.AvgTimePerFrame = m_InputFormat.AvgTimePerFrame _
                        And videoInfo.BmiHeader.BitCount = 24 Then

                        If dwFlags <> DMOSetType.TestOnly Then
                            ' Storing this does not clear m_OutputFormat2, and GetOutputType
                            ' reports this one first.
                            m_OutputFormat = videoInfo
                        End If

                        Return S_OK
                    End If
                ElseIf pmt.formatType = FormatType.VideoInfo2 Then
                    Dim videoInfo As VideoInfoHeader2 = CType(Marshal.PtrToStructure(pmt.formatPtr, GetType(VideoInfoHeader2)), VideoInfoHeader2)

                    Dim outputSize As Size = m_MJPEG.GetOutputSize()
                    If videoInfo.BmiHeader.Width = outputSize.Width _
                        And videoInfo.BmiHeader.Height = outputSize.Height _
                        And videoInfo.AvgTimePerFrame = m_InputFormat.AvgTimePerFrame _
                        And videoInfo.BmiHeader.BitCount = 24 Then

                        If dwFlags <> DMOSetType.TestOnly Then
                            m_OutputFormat2 = videoInfo
                        End If

                        Return S_OK
                    End If
                End If
            End If
            Return DMO_E_TYPE_NOT_ACCEPTED
        End If

        ' A major type other than video gets this HRESULT instead of DMO_E_TYPE_NOT_ACCEPTED.
        Return &H80040202
    End Function
    ''' <summary>
    ''' Runs on COM registration. It lists the DMO under the video encoder category with UYVY and
    ''' YUY2 inputs and an MJPG output, and on success writes a Merit value of 0 under the class's
    ''' CLSID key in both the native and the Wow6432Node views.
    ''' </summary>
    <ComRegisterFunction()> _
    Public Shared Sub DoRegister(ByVal t As Type)
        Dim hr As Integer

        Dim inputPMT(1) As DirectShowLib.DMO.DMOPartialMediatype

        inputPMT(0).type = DirectShowLib.MediaType.Video
        inputPMT(0).subtype = DirectShowLib.MediaSubType.UYVY

        inputPMT(1).type = DirectShowLib.MediaType.Video
        inputPMT(1).subtype = DirectShowLib.MediaSubType.YUY2

        Dim outputPMT(0) As DirectShowLib.DMO.DMOPartialMediatype

        outputPMT(0).type = DirectShowLib.MediaType.Video
        outputPMT(0).subtype = DirectShowLib.MediaSubType.MJPG

        hr = DMOUtils.DMORegister("MJPEG Encoder DMO", GetType(MJPEGDMO).GUID, DirectShowLib.DMO.DMOCategory.VideoEncoder, 0, inputPMT.Length, inputPMT, outputPMT.Length, outputPMT)
        If hr = S_OK Then
            Registry.SetValue("HKEY_CLASSES_ROOT\CLSID\{FE16B88E-E919-4042-9200-0937BCB9522B}", "Merit", 0)
            Registry.SetValue("HKEY_CLASSES_ROOT\Wow6432Node\CLSID\{FE16B88E-E919-4042-9200-0937BCB9522B}", "Merit", 0)
        End If
    End Sub


    ''' <summary>
    ''' Runs on COM unregistration and removes the DMO from the video encoder category.
    ''' </summary>
    <ComUnregisterFunction()> _
    Public Shared Sub UnregisterFunction(ByVal t As Type)
        Dim hr As Integer = DMOUtils.DMOUnregister(GetType(MJPEGDMO).GUID, DirectShowLib.DMO.DMOCategory.VideoEncoder)
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        ' Only a call through Dispose() disposes the encoder. The flag is set either way, so any
        ' later call does nothing.
        If Not Me.disposedValue Then
            If disposing Then
                _ClearMJPEG()
            End If

        End If
        Me.disposedValue = True
    End Sub

#Region " IDisposable Support "
    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#End Region

    ''' <summary>
    ''' In MJPEG every frame is a key frame, so the rate is 1 and the count of P frames per key
    ''' frame is 0.
    ''' </summary>
    Public Function get_KeyFrameRate(ByRef pKeyFrameRate As Integer) As Integer Implements IAMVideoCompression.get_KeyFrameRate
        '// MJPEG only
        pKeyFrameRate = 1
        Return S_OK
    End Function

    Public Function get_PFramesPerKeyFrame(ByRef pPFramesPerKeyFrame As Integer) As Integer Implements IAMVideoCompression.get_PFramesPerKeyFrame
        '// MJPEG only
        pPFramesPerKeyFrame = 0
        Return S_OK
    End Function

    Private m_Quality As Double

    ''' <summary>
    ''' Reports the fraction held in m_Quality, for example 0.9 for the default, not a percentage.
    ''' </summary>
    Public Function get_Quality(ByRef pQuality As Double) As Integer Implements IAMVideoCompression.get_Quality

        pQuality = m_Quality
        Return S_OK

    End Function

    ''' <summary>
    ''' There is no window to control: the size is fixed at 1, and put_WindowSize ignores its
    ''' argument.
    ''' </summary>
    Public Function get_WindowSize(ByRef pWindowSize As Long) As Integer Implements IAMVideoCompression.get_WindowSize

        '// no control available
        pWindowSize = 1
        Return S_OK

    End Function

    Private Const DEFAULT_QUALITY As Double = 0.9

    Public Function GetInfo(ByVal pszVersion As System.Text.StringBuilder, ByRef pcbVersion As Integer, ByVal pszDescription As System.Text.StringBuilder, ByRef pcbDescription As Integer, ByRef pDefaultKeyFrameRate As Integer, ByRef pDefaultPFramesPerKey As Integer, ByRef pDefaultQuality As Double, ByRef pCapabilities As CompressionCaps) As Integer Implements IAMVideoCompression.GetInfo

        ' A builder passed in is cleared and refilled in place; a builder created here for a
        ' Nothing argument exists only inside this call.
        If pszVersion Is Nothing Then pszVersion = New StringBuilder Else pszVersion.Clear()
        pszVersion.Append("1.0")
        ' "1.0" gives 3 x 2 = 6 bytes, and "MJPEG" below gives 5 x 2 = 10.
        pcbVersion = pszVersion.Length * 2  ' 2 bytes per character.
        If pszDescription Is Nothing Then pszDescription = New StringBuilder Else pszDescription.Clear()
        pszDescription.Append("MJPEG")
        pcbDescription = pszDescription.Length * 2  ' 2 bytes per character.
        pDefaultKeyFrameRate = 1
        pDefaultPFramesPerKey = 0
        pDefaultQuality = DEFAULT_QUALITY
        ' Quality is the only capability reported, and put_Quality is the only setter that stores
        ' a value.
        pCapabilities = CompressionCaps.CanQuality
        Return S_OK

    End Function

    ''' <summary>
    ''' Per-frame overrides are not offered; both override methods return E_NotImplemented.
    ''' </summary>
    Public Function OverrideFrameSize(ByVal FrameNumber As Integer, ByVal Size As Integer) As Integer Implements IAMVideoCompression.OverrideFrameSize

        '// no keyframes
        Return E_NotImplemented

    End Function

    Public Function OverrideKeyFrame(ByVal FrameNumber As Integer) As Integer Implements IAMVideoCompression.OverrideKeyFrame

        '// no keyframes
        Return E_NotImplemented

    End Function

    ''' <summary>
    ''' Accepted and ignored: the key frame rate stays at 1 whatever is passed.
    ''' </summary>
    Public Function put_KeyFrameRate(ByVal KeyFrameRate As Integer) As Integer Implements IAMVideoCompression.put_KeyFrameRate

        '// nop
        Return S_OK

    End Function

    Public Function put_PFramesPerKeyFrame(ByVal PFramesPerKeyFrame As Integer) As Integer Implements IAMVideoCompression.put_PFramesPerKeyFrame

        '// nop
        Return S_OK

    End Function

    ''' <summary>
    ''' Values above 1 are capped at 1, and exactly 0 becomes 0.01; for example, 1.5 stores 1 and
    ''' writes 100 to the registry, while 0.8 writes 80. The constructor of the next instance reads
    ''' that registry value. An existing encoder keeps the quality it was built with until
    ''' SetInputType builds a new one.
    ''' </summary>
    Public Function put_Quality(ByVal Quality As Double) As Integer Implements IAMVideoCompression.put_Quality
        If Quality > 1 Then Quality = 1
        If Quality = 0 Then Quality = 0.01
        m_Quality = Quality
        Registry.SetValue("HKEY_CURRENT_USER\Software\calneRel", "MJPEGQuality", m_Quality * 100)
        Return S_OK

    End Function

    Public Function put_WindowSize(ByVal WindowSize As Long) As Integer Implements IAMVideoCompression.put_WindowSize

        Return S_OK

    End Function
End Class
