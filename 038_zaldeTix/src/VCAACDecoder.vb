''' <summary>
''' AAC audio decoder on the native codec library. The shared CreateInstance builds the native
''' instance before the base constructor runs. If configuring the AAC codec then fails, the instance
''' is destroyed and cleared before the exception is thrown.
''' </summary>
Public Class VCAACDecoder
    Inherits FFAudioDecoder

    Sub New(ByVal sampleRate As Integer, ByVal channels As Integer)
        MyBase.New(CreateInstance(), channels, sampleRate)

        Dim hr As Integer = calneRelCodecLibrary.FF_SetAudioCodec(m_Instance, "aac", 0, m_SampleRate, m_Channels, 0, Nothing, 1)
        If hr <> 0 Then
            calneRelCodecLibrary.FF_DestroyInstance(m_Instance)
            m_Instance = IntPtr.Zero
            Throw New VCException("Error configuring decoder: " & hr.ToString)
        End If
    End Sub

    Private Shared Function CreateInstance() As IntPtr
        Dim inst As IntPtr = calneRelCodecLibrary.FF_CreateInstance()
        If inst = IntPtr.Zero Then
            Throw New VCException("Error creating decoder instance.")
        End If
        Return inst
    End Function
End Class
