''' <summary>
''' Holds a composition on a fixed 1920 × 1080 document, built on the dispatcher thread, for
''' rendering single objects to thumbnails. The composition and the document are registered with
''' AddDisp so they are disposed together with the preview. GetThumbnail renders on the dispatcher
''' thread as well and returns the stream produced there, which the caller then owns.
''' </summary>
Public Class GraphicsPreview
    Inherits GraphicsBase
    Dim m_Device As GraphicsDevice
    Dim m_Composition As GraphicsComposition
    Public Sub New(dev As GraphicsDevice)
        m_Device = dev
        CreateMTA()
    End Sub

    Private Sub CreateMTA()
        GraphicsDispatcher.Current.Invoke(Sub()
                                              Dim doc As New GraphicsDocument(1920, 1080)
                                              m_Composition = New GraphicsComposition(m_Device, doc)
                                              AddDisp(m_Composition)
                                              AddDisp(doc)
                                          End Sub)
    End Sub
    Public ReadOnly Property Composition() As GraphicsComposition
        Get
            Return m_Composition
        End Get
    End Property
    Public Function GetThumbnail(o As GraphicsObject) As IO.Stream
        Dim s As IO.Stream = Nothing
        GraphicsDispatcher.Current.Invoke(Sub()
                                              s = o.RenderToStream()
                                          End Sub)
        Return s
    End Function
End Class
