Imports System.Runtime.InteropServices

Friend Class Winmm

    ''' <summary>
    ''' Requests a minimum resolution, in milliseconds, for the system timers.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function timeBeginPeriod(ByVal uPeriod As UInteger) As UInteger
    End Function

    ''' <summary>
    ''' Clears a resolution set by timeBeginPeriod; uPeriod must match that call.
    ''' </summary>
    <DllImport("winmm.dll")>
    Public Shared Function timeEndPeriod(ByVal uPeriod As UInteger) As UInteger
    End Function

End Class
