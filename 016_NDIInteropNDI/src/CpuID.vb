''' <summary>
''' Reports the processor's SSE extensions that the sender needs.
''' </summary>
Public Class CpuID
    Public Structure SSEFlags
        Public SSSE3 As Boolean
    End Structure

    Private Const PF_SSSE3_INSTRUCTIONS_AVAILABLE As Integer = 36

    Public Shared Function GetSSEFlags() As SSEFlags
        Dim r As New SSEFlags
        If Environment.OSVersion.Platform = PlatformID.Win32NT Then
            r.SSSE3 = Kernel32.IsProcessorFeaturePresent(PF_SSSE3_INSTRUCTIONS_AVAILABLE)
        Else
            ' Other systems list the processor's flags here.
            r.SSSE3 = IO.File.ReadAllText("/proc/cpuinfo").Contains(" ssse3")
        End If
        Return r
    End Function
End Class
