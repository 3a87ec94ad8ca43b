' Reads a media file through a Media Foundation source reader and hands out its samples as frames.
' The constructor starts Media Foundation, opens the reader and builds the stream list once.
' GetNextFrame then pulls one sample at a time, wraps video and audio samples in MFFrame, tracks
' the last timestamp and decides end of file from the set of streams that have ended. Duration is
' queried from the media source itself.
Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

Public Class MFFileSource
    Inherits VCSourceBase
    Private m_Source As IMFSourceReader
    ''' <summary>
    ''' VB hex literals that overflow wrap to negative Integer values. For example, &amp;HFFFFFFFF
    ''' is -1, which carries the same 32 bits as the unsigned index the reader expects.
    ''' </summary>
    Const MF_SOURCE_READER_MEDIASOURCE As Integer = &HFFFFFFFF
    Const MF_SOURCE_READER_FIRST_VIDEO_STREAM As Integer = &HFFFFFFFC
    Const MF_SOURCE_READER_FIRST_AUDIO_STREAM As Integer = &HFFFFFFFD
    ''' <summary>
    ''' Holds the timestamp of the last delivered video or audio frame, and only those frames update
    ''' it.
    ''' </summary>
    Private m_CurrentPosition As Long = 0
    Private m_Streams As VCInfo()
    ''' <summary>
    ''' A HashSet, so a stream that reports its end more than once is counted only once.
    ''' </summary>
    Private m_EndedStreams As New HashSet(Of Integer)

    ''' <summary>
    ''' A stream whose selection query fails is counted as not selected.
    ''' </summary>
    Private Function SelectedStreamCount() As Integer
        Dim count As Integer = 0
        For i As Integer = 0 To m_Streams.Length - 1
            Dim selected As Boolean = False
            If m_Source.GetStreamSelection(i, selected) = 0 AndAlso selected Then count += 1
        Next
        Return count
    End Function

    ''' <summary>
    ''' Media Foundation is started before the reader is created. If building the stream list
    ''' throws, the reader is released before the exception is rethrown, so a failed constructor
    ''' holds no COM reference.
    ''' </summary>
    Public Sub New(szFilename As String)
        MFBase.Startup()
        Dim hr As Integer = MFExtern.MFCreateSourceReaderFromURL(szFilename, Nothing, m_Source)
        If hr <> 0 Then
            Throw New VCException("Could not create File Source for file: " & szFilename & ": " & Hex(hr))
        End If

        Try
            GetStreamsInternal()
        Catch
            Marshal.ReleaseComObject(m_Source)
            m_Source = Nothing
            Throw
        End Try
    End Sub

    ''' <summary>
    ''' Returns Nothing when the stream index has no current media type, which GetStreamsInternal
    ''' treats as the end of the list. It also returns Nothing if the major type or subtype cannot
    ''' be read. An unsupported subtype throws from MFHelper instead.
    ''' </summary>
    Private Function GetStreamInternal(streamIndex As Integer) As VCInfo
        Dim pMediaType As IMFMediaType = Nothing
        Dim hr As Integer = m_Source.GetCurrentMediaType(streamIndex, pMediaType)
        If hr = 0 Then
            Dim major As Guid
            Dim sub2 As Guid

            Dim pInfo As VCInfo = Nothing

            If pMediaType.GetMajorType(major) = 0 AndAlso pMediaType.GetGUID(MFAttributesClsid.MF_MT_SUBTYPE, sub2) = 0 Then
                If major = MFMediaType.Video Then
                    'make sure subtypes are only those which we know
                    Dim sz = MFHelper.GetFrameSize(pMediaType)
                    Dim visible = MFHelper.GetDisplayRectangle(pMediaType)


                    Dim ratio = MFHelper.GetFrameRate(pMediaType)

                    ' The frame-rate argument is the average time per frame that GetFrameRate
                    ' returns, not a count of frames per second.
                    pInfo = New VCVideoInfo(streamIndex, MFHelper.GetVCVideoFormatFromSubType(sub2),
                                            sz, ratio,
                                            New Integer(0) {}, visible)
                ElseIf major = MFMediaType.Audio Then
                    Dim freq As UInteger = 0
                    Dim lng As UInteger = 0

                    ' If an attribute is absent, freq or lng keeps its initial value of 0.
                    pMediaType.GetUINT32(MFAttributesClsid.MF_MT_AUDIO_SAMPLES_PER_SECOND, freq)
                    pMediaType.GetUINT32(MFAttributesClsid.MF_MT_AUDIO_NUM_CHANNELS, lng)

                    pInfo = New VCAudioInfo(streamIndex, freq, lng, MFHelper.GetVCAudioFormatFromSubType(sub2))
                Else
                    pInfo = New VCUnknownInfo(streamIndex)
                End If
            End If

            Return pInfo

        End If

        Return Nothing
    End Function
    ''' <summary>
    ''' Probes indexes 0, 1, 2 and so on until the first Nothing. As a result, each array position
    ''' equals its reader stream index, which GetNextFrame relies on when it indexes m_Streams by
    ''' dwStreamIndex.
    ''' </summary>
    Private Sub GetStreamsInternal()
        Dim lst As New List(Of VCInfo)
        Dim idx As Integer = 0
        Do
            Dim pInfo As VCInfo = GetStreamInternal(idx)
            If pInfo Is Nothing Then Exit Do
            lst.Add(pInfo)
            idx += 1
        Loop

        m_Streams = lst.ToArray()
    End Sub
    Protected Overrides Sub DisposeInternal()
        If m_Source IsNot Nothing Then
            Marshal.ReleaseComObject(m_Source)
            m_Source = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    Public Overrides Sub SetPosition(pos As Long)
        Throw New NotImplementedException()
    End Sub

    ''' <summary>
    ''' When the reader returns no sample, p is left untouched, so the caller keeps whatever value
    ''' it passed in.
    ''' </summary>
    Public Overrides Function GetNextFrame(ByRef p As VCFrame) As VCSourceStatus
        Dim dwStreamIndex As Integer = 0
        Dim dwFlags As MFSourceReaderFlag = MFSourceReaderFlag.None
        Dim timestamp As Long = 0
        Dim sample As IMFSample = Nothing

        Dim hr As Integer = m_Source.ReadSample(&HFFFFFFFE, 0, dwStreamIndex, dwFlags, timestamp, sample)
        If hr <> 0 Then
            Throw New VCException("Could not get next packet: " & Hex(hr))
        End If
        If sample IsNot Nothing Then
            Dim strm = m_Streams(dwStreamIndex)
            If strm IsNot Nothing AndAlso (strm.FrameType = VCFrameType.Video Or strm.FrameType = VCFrameType.Audio) Then
                ' The frame takes ownership of the sample and releases it on dispose. A sample
                ' from any other kind of stream is released right away in the Else branch.
                Dim frame As New MFFrame(sample, strm)
                p = frame
                m_CurrentPosition = timestamp
            Else
                p = Nothing
                Marshal.ReleaseComObject(sample)
            End If
        End If

        ' This is an equality test, so EOF is returned only when EndOfStream is the only flag
        ' set, and only once every selected stream has reported its end.
        If dwFlags = MFSourceReaderFlag.EndOfStream Then
            m_EndedStreams.Add(dwStreamIndex)
            ' With two selected streams, the first end-of-stream gives a count of 1, which is less
            ' than 2, so OK is returned. The second end-of-stream gives 2, so EOF is returned.
            If m_EndedStreams.Count >= SelectedStreamCount() Then
                Return VCSourceStatus.EOF
            End If
        End If

        Return VCSourceStatus.OK
    End Function

    Public Overrides Function GetDuration() As Long
        Dim p As New PropVariant()
        ' Queries the media source rather than a single stream. A failing HRESULT becomes a .NET
        ' exception.
        Marshal.ThrowExceptionForHR(m_Source.GetPresentationAttribute(MF_SOURCE_READER_MEDIASOURCE, MFAttributesClsid.MF_PD_DURATION, p))
        Return p.longValue
    End Function

    Public Overrides Function GetPosition() As Long
        Return m_CurrentPosition
    End Function

    ''' <summary>
    ''' Returns the internal array itself, so changes a caller makes to it are seen by this source.
    ''' </summary>
    Public Overrides Function GetStreams() As VCInfo()
        Return m_Streams
    End Function
End Class
