''' <summary>
''' Plain event-argument containers for a WebRTC session, each carrying its payload in public fields
''' with no logic; the code raising an event fills these fields before handlers read them.
''' </summary>
Public Class WebRTCInstanceEventArgs
    Inherits EventArgs

    Public JSON As String
End Class

Public Class WebRTCInstanceExceptionArgs
    Inherits EventArgs

    Public Exception As Exception

End Class


Public Class WebRTCSREventArgs
    Inherits EventArgs

    Public StreamType As WebRTCStreamType
    Public NTPTimestamp As Long
    Public RTPTimestamp As Long
End Class

Public Class WebRTCProcessRTCPEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Never initialized here, so it stays Nothing until the raiser assigns an array.
    ''' </summary>
    Public RTCP() As WebRTCRTCP

End Class

Public Class WebRTCRTCP
    Public Type As WebRTCRTCPType

End Class

Public Class WebRTCFrameArrivedEventArgs
    Inherits EventArgs

    ''' <summary>
    ''' Created with the args, so handlers never receive a null Data.
    ''' </summary>
    Public Data As New WebRTCData
    Public Width As Integer
    Public Height As Integer
    Public KeyFrameNeeded As Boolean

End Class

Public Class WebRTCSamplesArrivedEventArgs
    Inherits EventArgs

    Public Timestamp As Long
    Public ClockRate As Integer
    Public Channels As Integer
    ''' <summary>
    ''' Unlike Data in the frame args, this array starts as Nothing until assigned; SamplesLength is
    ''' kept separately from it.
    ''' </summary>
    Public Samples() As Byte
    Public SamplesLength As Integer
End Class

Public Class WebRTCTextArrivedEventArgs
    Inherits EventArgs

    Public Type As String
    Public Text As String
End Class
