''' <summary>
''' Abstract base whose derived classes must implement decoding WebRTCData into a
''' WebRTCVideoSurface, reporting an integer native format, and creating surfaces of a given width,
''' height and format.
''' </summary>
Public MustInherit Class WebRTCVideoRenderer
    Inherits WebRTCBase

    Public MustOverride Function Decode(ByVal data As WebRTCData) As WebRTCVideoSurface
    Public MustOverride Function GetNativeFormat() As Integer
    Public MustOverride Function CreateSurface(ByVal width As Integer, ByVal height As Integer, ByVal fmt As Integer) As WebRTCVideoSurface

    Protected Sub New()
    End Sub

    ''' <summary>
    ''' Set by derived classes. Callers only read it through KeyFrameNeeded.
    ''' </summary>
    Protected m_KeyFrameNeeded As Boolean = False
    ''' <summary>
    ''' Starts False and changes only when a derived class assigns m_KeyFrameNeeded, because this
    ''' base class never sets or resets it.
    ''' </summary>
    Public ReadOnly Property KeyFrameNeeded() As Boolean
        Get
            Return m_KeyFrameNeeded
        End Get
    End Property


End Class
