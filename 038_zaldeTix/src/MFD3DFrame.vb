' Base for frames backed by a Direct3D surface. Subclass constructors fill m_SurfaceBuffer after
' MyBase.New, GetBuffer returns that surface for any index, and dispose frees it before the base
' frame releases the sample and its media buffer.
Imports zaldeTix.MediaFoundation

Public MustInherit Class MFD3DFrame
    Inherits MFFrame

    ''' <summary>
    ''' Stays Nothing unless a subclass constructor sets it.
    ''' </summary>
    Protected m_SurfaceBuffer As MFD3DBuffer
    Public Sub New(s As IMFSample, info As VCVideoInfo)
        MyBase.New(s, info)
    End Sub


    Public Overrides Function GetBuffer(index As Integer) As VCBuffer
        Return m_SurfaceBuffer
    End Function

    Protected Overrides Sub DisposeInternal()
        If m_SurfaceBuffer IsNot Nothing Then
            m_SurfaceBuffer.Dispose()
            m_SurfaceBuffer = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
