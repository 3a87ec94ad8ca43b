''' <summary>
''' Turns a native FF audio frame into a VCSample of interleaved single-precision samples. Packed
''' float data is copied straight in, and planar float is gathered into scratch storage and
''' interleaved. 16- and 32-bit integer data is copied to scratch storage and scaled toward -1 to 1.
''' The three scratch arrays are allocated on first need, reused by later calls, and dropped on
''' dispose.
''' </summary>
Public Class FFSampleConverter
    Inherits VCBase

    ''' <summary>
    ''' Scratch size in elements. For the planar and integer formats, NumSamples times Channels
    ''' above 192000 makes Marshal.Copy throw; stereo allows at most 96000 samples.
    ''' </summary>
    Const TEMP_LENGTH As Integer = 192000
    Private m_Temp16 As Int16()
    Private m_Temp32 As Int32()
    Private m_TempF32 As Single()

    Public Sub New()

    End Sub


    Public Function Process(f As vMixCodecLibrary.FFFrame) As VCSample
        Dim samples As New VCSample(f.NumSamples, f.SampleRate, f.Channels, f.PTS)
        ' Total values across all channels; 1024 samples in stereo gives 2048.
        Dim len As Integer = f.NumSamples * f.Channels

        Dim fs = samples.Samples
        Select Case f.SampleFormat
            Case FFSampleFormat.F32
                ' we copy directly from source to destination

                System.Runtime.InteropServices.Marshal.Copy(f.Data(0), fs, 0, len)
            Case FFSampleFormat.F32P
                ' we need to interleave the samples
                ' source is of the form LLLRRR
                ' destination will be LRLRLR
                If m_TempF32 Is Nothing Then
                    ReDim m_TempF32(TEMP_LENGTH - 1)
                End If
                Dim offset As Integer = 0
                For i = 0 To f.Channels - 1
                    ' Planes are copied end to end, so channel c starts at c times NumSamples.
                    System.Runtime.InteropServices.Marshal.Copy(f.Data(i), m_TempF32, offset, f.NumSamples)
                    offset += f.NumSamples
                Next
                Dim o2 = 0
                For cc = 0 To f.Channels - 1
                    For i = 0 To f.NumSamples - 1

                        ' Value o2 for channel cc and sample i goes to index i*Channels+cc. With 2
                        ' channels and 3 samples, the right channel's second value (o2 = 4) lands
                        ' at index 3.
                        fs(i * f.Channels + cc) = m_TempF32(o2)
                        o2 += 1
                    Next
                Next
            Case FFSampleFormat.S16
                If m_Temp16 Is Nothing Then
                    ReDim m_Temp16(TEMP_LENGTH - 1)
                End If
                System.Runtime.InteropServices.Marshal.Copy(f.Data(0), m_Temp16, 0, len)
                ' to convert s16 to single: divide by 32767
                For i = 0 To len - 1
                    fs(i) = m_Temp16(i)
                    ' -32768 maps slightly below -1, to about -1.00003.
                    fs(i) /= 32767
                Next
            Case FFSampleFormat.S32
                If m_Temp32 Is Nothing Then
                    ReDim m_Temp32(TEMP_LENGTH - 1)
                End If
                System.Runtime.InteropServices.Marshal.Copy(f.Data(0), m_Temp32, 0, len)
                ' to convert to single: divide by 2147483647
                For i = 0 To len - 1
                    ' Int32 values larger than 2^24 in magnitude can lose low bits when converted
                    ' to Single, before the scaling.
                    fs(i) = m_Temp32(i)
                    fs(i) /= 2147483647
                Next
            ' Any other sample format returns the sample as constructed, with no data copied.
            Case Else
        End Select
        Return samples
    End Function

    Protected Overrides Sub DisposeInternal()
        ' A later Process call reallocates whichever scratch array it needs.
        m_Temp16 = Nothing
        m_Temp32 = Nothing
        m_TempF32 = Nothing
        MyBase.DisposeInternal()
    End Sub

End Class
