''' <summary>
''' KeyFrameNeeded only reports m_KeyFrameNeeded. Subclasses are its only writers.
''' </summary>
Public MustInherit Class WebRTCVideoRenderer
    Inherits WebRTCBase

    ''' <summary>
    ''' Starts False, so a new renderer reports no key frame needed until a subclass sets this
    ''' field.
    ''' </summary>
    Protected m_KeyFrameNeeded As Boolean = False
    Public MustOverride Function Decode(ByVal data As WebRTCData) As WebRTCVideoSurface
    Public MustOverride Function GetNativeFormat() As Integer
    Public MustOverride Function CreateSurface(ByVal width As Integer, ByVal height As Integer, ByVal fmt As Integer) As WebRTCVideoSurface
    ''' <summary>
    ''' Read-only, so callers can poll the flag but never clear or set it.
    ''' </summary>
    Public ReadOnly Property KeyFrameNeeded As Boolean
        Get
            Return m_KeyFrameNeeded
        End Get
    End Property
End Class
