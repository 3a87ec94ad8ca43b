''' <summary>
''' Factory for creating calneRel graphics compositions.
''' </summary>
Public MustInherit Class GraphicsFactory
    Inherits GraphicsBase
    Dim m_Device As GraphicsDevice
    Dim m_Renderer As GraphicsRenderer
    Protected m_FPS As GraphicsRational
    ''' <summary>
    ''' Creates a new factory using specified frame rate, Main thread context is assumed.
    ''' </summary>
    Public Sub New(fps As GraphicsRational)
        m_FPS = fps
        GraphicsDispatcher.Current.Invoke(Sub()
                                              m_Device = CreateDevice()
                                              AddDisp(m_Device)
                                              m_Renderer = New GraphicsRenderer(m_Device)
                                              AddDisp(m_Renderer)
                                          End Sub)
    End Sub
    ''' <summary>
    ''' Returns the factory graphics device.
    ''' </summary>
    Public ReadOnly Property Device() As GraphicsDevice
        Get
            Return m_Device
        End Get
    End Property
    ''' <summary>
    ''' Returns the factory graphics renderer
    ''' </summary>
    Public ReadOnly Property Renderer() As GraphicsRenderer
        Get
            Return m_Renderer
        End Get
    End Property
    ''' <summary>
    ''' Creates a composition instance and adds to renderer.
    ''' </summary>
    Public Function CreateInstance(doc As GraphicsDocument) As GraphicsInstance
        Return New GraphicsInstance(Me, doc)
    End Function
    ''' <summary>
    ''' Opens a graphics document and creates an instance of it.
    ''' </summary>
    Public Function OpenInstance(szFilename As String) As GraphicsInstance
        Dim doc As GraphicsDocument = OpenDocument(szFilename)
        Return CreateInstance(doc)
    End Function
    ''' <summary>
    ''' Opens a graphics document.
    ''' </summary>
    Public Function OpenDocument(szFilename As String) As GraphicsDocument
        If IO.File.Exists(szFilename) = False Then
            Throw New GraphicsException("File Not Found: " & szFilename)
        End If
        Using str As New IO.FileStream(szFilename, IO.FileMode.Open, IO.FileAccess.Read, IO.FileShare.Read)
            Dim b(1) As Byte
            If str.Read(b, 0, b.Length) < b.Length Then
                Throw New GraphicsException("Invalid file format.")
            End If
            str.Position = 0
            Dim doc As GraphicsDocument = Nothing
            If b(0) = Asc("P"c) And b(1) = Asc("K"c) Then
                doc = New GraphicsDocumentZip(str, m_Device)
            Else
                doc = New GraphicsDocumentXML(str)
            End If
            Return doc
        End Using
    End Function
    ''' <summary>
    ''' Creates a graphics device.
    ''' </summary>
    Public MustOverride Function CreateDevice() As GraphicsDevice
End Class
