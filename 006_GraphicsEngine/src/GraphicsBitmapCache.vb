''' <summary>
''' Receives the frames of a requested source, or Nothing when it could not be loaded.
''' </summary>
Public Delegate Sub GraphicsBitmapCacheCallback(ByVal source As String, ByVal bitmaps() As GraphicsBitmapResource)

''' <summary>
''' Shares the bitmaps of each source between its users. A source is a file, a folder of frames
''' (an image sequence), "resource:name" for an image built into the engine, or a bitmap that an
''' open document holds. Frames are released when no user and no document holds them.
''' </summary>
Public Class GraphicsBitmapCache
    Inherits GraphicsBase

    Private Const RESOURCE_PREFIX As String = "resource:"

    Private Class CacheItem
        Public Frames() As GraphicsBitmapResource
        Public References As Integer
        Public Documents As Integer
    End Class

    Private m_Device As GraphicsDevice
    Private m_Items As New Dictionary(Of String, CacheItem)(StringComparer.OrdinalIgnoreCase)

    Public Sub New(ByVal dev As GraphicsDevice)
        m_Device = dev
    End Sub

    ''' <summary>
    ''' Loads the source on the dispatcher if needed and hands its frames to callback there.
    ''' </summary>
    Public Sub RequestResource(ByVal source As String, ByVal callback As GraphicsBitmapCacheCallback)
        GraphicsDispatcher.Current.BeginInvoke(Sub(state)
                                                   Dim frames() As GraphicsBitmapResource = Nothing
                                                   Try
                                                       frames = GetFrames(source)
                                                   Catch ex As Exception
                                                       GraphicsLogging.WriteWarning(ex.Message, source)
                                                   End Try
                                                   callback(source, frames)
                                               End Sub)
    End Sub

    Private Function GetFrames(ByVal source As String) As GraphicsBitmapResource()
        SyncLock m_Items
            Dim item As CacheItem = Nothing
            If Not m_Items.TryGetValue(source, item) Then
                Dim frames() As GraphicsBitmapResource = Load(source)
                If frames Is Nothing OrElse frames.Length = 0 Then Return Nothing
                For Each f In frames
                    f.Shared = True
                Next
                item = New CacheItem With {.Frames = frames}
                m_Items.Add(source, item)
            End If
            item.References += 1
            Return item.Frames
        End SyncLock
    End Function

    Private Function Load(ByVal source As String) As GraphicsBitmapResource()
        If source.StartsWith(RESOURCE_PREFIX, StringComparison.OrdinalIgnoreCase) Then
            Using s As IO.Stream = GetType(GraphicsBitmapCache).Assembly.GetManifestResourceStream(source.Substring(RESOURCE_PREFIX.Length))
                If s Is Nothing Then Return Nothing
                Return {m_Device.CreateBitmap(source, s)}
            End Using
        ElseIf IO.Directory.Exists(source) Then
            Dim files() As String = IO.Directory.GetFiles(source)
            Array.Sort(files, StringComparer.OrdinalIgnoreCase)
            Return Array.ConvertAll(files, Function(f) m_Device.CreateBitmap(f))
        ElseIf IO.File.Exists(source) Then
            Return {m_Device.CreateBitmap(source)}
        End If
        Return Nothing
    End Function

    ''' <summary>
    ''' A user gives back the frames it was handed.
    ''' </summary>
    Public Sub ReturnResources(ByVal frames() As GraphicsBitmapResource)
        SyncLock m_Items
            For Each kv In m_Items
                If kv.Value.Frames Is frames Then
                    kv.Value.References -= 1
                    Release(kv.Key)
                    Exit For
                End If
            Next
        End SyncLock
    End Sub

    ''' <summary>
    ''' A document holds the frames of filename until RemoveFromDocument. A source that is already
    ''' cached keeps its frames.
    ''' </summary>
    Public Sub AddFromDocument(ByVal filename As String, ByVal frames() As GraphicsBitmapResource)
        SyncLock m_Items
            Dim item As CacheItem = Nothing
            If m_Items.TryGetValue(filename, item) Then
                For Each f In frames
                    f.Dispose()
                Next
            Else
                item = New CacheItem With {.Frames = frames}
                m_Items.Add(filename, item)
            End If
            item.Documents += 1
        End SyncLock
    End Sub

    Public Sub RemoveFromDocument(ByVal filename As String)
        SyncLock m_Items
            Dim item As CacheItem = Nothing
            If m_Items.TryGetValue(filename, item) Then
                item.Documents -= 1
                Release(filename)
            End If
        End SyncLock
    End Sub

    Private Sub Release(ByVal source As String)
        Dim item As CacheItem = m_Items(source)
        If item.References <= 0 AndAlso item.Documents <= 0 Then
            m_Items.Remove(source)
            For Each f In item.Frames
                f.Dispose()
            Next
        End If
    End Sub

    ''' <summary>
    ''' The sources that a user or a document holds.
    ''' </summary>
    Public Function GetURLsInUse() As String()
        SyncLock m_Items
            Return m_Items.Keys.ToArray
        End SyncLock
    End Function

    Public Function GetResources(ByVal url As String) As GraphicsBitmapResource()
        SyncLock m_Items
            Dim item As CacheItem = Nothing
            If m_Items.TryGetValue(url, item) Then Return item.Frames
        End SyncLock
        Return New GraphicsBitmapResource() {}
    End Function

    Protected Overrides Sub DisposeInternal()
        SyncLock m_Items
            For Each item In m_Items.Values
                For Each f In item.Frames
                    f.Dispose()
                Next
            Next
            m_Items.Clear()
        End SyncLock
        MyBase.DisposeInternal()
    End Sub
End Class

''' <summary>
''' Binds a bitmap property to a data item of type Image that holds its source.
''' </summary>
Public Class GraphicsDataBitmap
    Private m_Property As GraphicsProperty
    Private m_Item As IGraphicsDataItem

    Public Sub New(ByVal data As GraphicsDataImpl, ByVal bitmapProperty As GraphicsProperty, ByVal itemName As String, ByVal obj As IGraphicsObject)
        m_Property = bitmapProperty
        m_Item = data.Add(itemName, GraphicsDataType.Image, Nothing, obj, Nothing, GetSource())
    End Sub

    Private Function GetSource() As String
        Dim b As GraphicsBitmapSource = TryCast(m_Property.Value, GraphicsBitmapSource)
        If b Is Nothing Then Return ""
        Return b.Source
    End Function

    ''' <summary>
    ''' Shows the bitmap's current source in the data item.
    ''' </summary>
    Public Sub Update()
        m_Item.SetInitialValue(GetSource())
    End Sub

    ''' <summary>
    ''' Applies an incoming value of this item to the bitmap's source.
    ''' </summary>
    Public Sub ProcessPending(ByVal items() As IGraphicsDataItem)
        If items Is Nothing Then Return
        For Each i In items
            If i.Name = m_Item.Name Then
                Dim b As GraphicsBitmapSource = TryCast(m_Property.Value, GraphicsBitmapSource)
                If b IsNot Nothing Then b.Source = i.Value
                Exit For
            End If
        Next
    End Sub
End Class

''' <summary>
''' A device vertex buffer, and the engine's standard geometries in the device's -1 to 1 space.
''' </summary>
Public Class GraphicsVertexBufferResource
    Inherits GraphicsResource

    Private m_Description As GraphicsVertexDescription

    Public Sub New(ByVal v As GraphicsVertexDescription)
        m_Description = v
    End Sub

    Public ReadOnly Property Description As GraphicsVertexDescription
        Get
            Return m_Description
        End Get
    End Property

    Public ReadOnly Property Count As Integer
        Get
            Return m_Description.Vertices.Length
        End Get
    End Property

    Private Shared Function V(ByVal x As Single, ByVal y As Single, ByVal z As Single, ByVal u As Single, ByVal w As Single, ByVal n As GraphicsVector) As GraphicsVertex
        Return New GraphicsVertex With {.Position = New GraphicsVector(x, y, z), .Texture = New GraphicsVector2(u, w), .Normal = n}
    End Function

    ''' <summary>
    ''' A front facing square as a strip: top left, top right, bottom left, bottom right.
    ''' </summary>
    Public Shared Function CreatePlane() As GraphicsVertexDescription
        Dim n As New GraphicsVector(0, 0, -1)
        Return New GraphicsVertexDescription({V(-1, 1, 0, 0, 0, n), V(1, 1, 0, 1, 0, n), V(-1, -1, 0, 0, 1, n), V(1, -1, 0, 1, 1, n)}, GraphicsVertexType.TriangleStrip)
    End Function

    Public Shared Function CreateTriangle() As GraphicsVertexDescription
        Dim n As New GraphicsVector(0, 0, -1)
        Return New GraphicsVertexDescription({V(0, 1, 0, 0.5F, 0, n), V(1, -1, 0, 1, 1, n), V(-1, -1, 0, 0, 1, n)}, GraphicsVertexType.TriangleList)
    End Function

    ''' <summary>
    ''' Six faces as a triangle list, the front face at depth 0 and the back at 2.
    ''' </summary>
    Public Shared Function CreateCube() As GraphicsVertexDescription
        Dim l As New List(Of GraphicsVertex)
        ' Each face: normal, then the corners top left, top right, bottom left, bottom right.
        Dim faces()() As Single = {
            New Single() {0, 0, -1, -1, 1, 0, 1, 1, 0, -1, -1, 0, 1, -1, 0},
            New Single() {0, 0, 1, 1, 1, 2, -1, 1, 2, 1, -1, 2, -1, -1, 2},
            New Single() {-1, 0, 0, -1, 1, 2, -1, 1, 0, -1, -1, 2, -1, -1, 0},
            New Single() {1, 0, 0, 1, 1, 0, 1, 1, 2, 1, -1, 0, 1, -1, 2},
            New Single() {0, 1, 0, -1, 1, 2, 1, 1, 2, -1, 1, 0, 1, 1, 0},
            New Single() {0, -1, 0, -1, -1, 0, 1, -1, 0, -1, -1, 2, 1, -1, 2}}
        For Each f In faces
            Dim n As New GraphicsVector(f(0), f(1), f(2))
            Dim c() As GraphicsVertex = {V(f(3), f(4), f(5), 0, 0, n), V(f(6), f(7), f(8), 1, 0, n), V(f(9), f(10), f(11), 0, 1, n), V(f(12), f(13), f(14), 1, 1, n)}
            l.AddRange({c(0), c(1), c(2), c(2), c(1), c(3)})
        Next
        Return New GraphicsVertexDescription(l.ToArray, GraphicsVertexType.TriangleList)
    End Function
End Class
