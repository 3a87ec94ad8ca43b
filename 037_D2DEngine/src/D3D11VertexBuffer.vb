' Uploads a vertex description to Direct3D 11 as a GPU vertex buffer with no CPU access, plus a
' matching index buffer, and exposes the topology, binding and index buffer for drawing. The
' constructor converts each engine vertex into the packed VertexType layout and writes the results
' through a DataStream into the vertex buffer. It then writes a sequential 32-bit index list of
' the same length. Both buffers are registered through AddDisp.
Imports SlimDX
Imports SlimDX.Direct3D11
Imports SlimDX.DXGI
Public Class D3D11VertexBuffer
    Inherits GraphicsEngine.GraphicsVertexBufferResource

    Private m_Device As D3D11Device
    Private m_Buffer As Direct3D11.Buffer
    Private m_Index As Direct3D11.Buffer
    Private m_Binding As VertexBufferBinding
    Private m_Type As PrimitiveTopology

    Public Sub New(d As D3D11Device, gvd As GraphicsEngine.GraphicsVertexDescription)

        MyBase.New(gvd)

        m_Device = d

        ' Any vertex type other than TriangleList is drawn as a triangle strip.
        If gvd.Type = GraphicsEngine.GraphicsVertexType.TriangleList Then
            m_Type = Direct3D11.PrimitiveTopology.TriangleList
        Else
            m_Type = Direct3D11.PrimitiveTopology.TriangleStrip
        End If

        Dim vert As GraphicsEngine.GraphicsVertex() = gvd.Vertices
        ' The array is sized from the base class Count, so gvd.Vertices must hold at least that
        ' many entries.
        Dim verts As VertexType() = New VertexType(Me.Count - 1) {}
        For x As Integer = 0 To verts.Length - 1
            verts(x).Position = New Vector3(vert(x).Position.X, vert(x).Position.Y, vert(x).Position.Z)
            verts(x).Texture = New Vector2(vert(x).Texture.X, vert(x).Texture.Y)
            verts(x).Normal = New Vector3(vert(x).Normal.X, vert(x).Normal.Y, vert(x).Normal.Z)
        Next

        Dim bdesc As New BufferDescription()
        With bdesc
            .Usage = ResourceUsage.Default
            ' VertexType is three floats, two floats and three floats, which is 32 bytes per
            ' vertex, so 36 vertices need 1152 bytes.
            .SizeInBytes = System.Runtime.InteropServices.Marshal.SizeOf(GetType(VertexType)) * verts.Length
            .BindFlags = BindFlags.VertexBuffer
            .CpuAccessFlags = Direct3D11.CpuAccessFlags.None
        End With

        Using strm As New DataStream(bdesc.SizeInBytes, True, True)
            For x As Integer = 0 To verts.Length - 1
                strm.Write(verts(x))
            Next

            strm.Position = 0
            m_Buffer = New Direct3D11.Buffer(d.Device, strm, bdesc)


            MyBase.AddDisp(m_Buffer)
        End Using

        bdesc = New BufferDescription()
        With bdesc
            .Usage = ResourceUsage.Default
            .BindFlags = BindFlags.IndexBuffer
            ' The indices are simply 0 to n-1 at 4 bytes each (36 vertices give 144 bytes), so
            ' indexed drawing visits the vertices in their stored order.
            .SizeInBytes = 4 * verts.Length
        End With

        Using strm As New DataStream(bdesc.SizeInBytes, True, True)
            For x As Integer = 0 To verts.Length - 1
                strm.Write(CType(x, UInt32))
            Next

            strm.Position = 0
            m_Index = New Direct3D11.Buffer(d.Device, strm, bdesc)

            MyBase.AddDisp(m_Index)
        End Using


        ' The stride equals the VertexType size and the offset is zero, so drawing starts at the
        ' first vertex in m_Buffer.
        m_Binding = New VertexBufferBinding(m_Buffer, System.Runtime.InteropServices.Marshal.SizeOf(GetType(VertexType)), 0)

    End Sub

    ''' <summary>
    ''' The field order sets the byte layout of each vertex written to the GPU buffer.
    ''' </summary>
    Private Structure VertexType
        Public Position As Vector3
        Public Texture As Vector2
        Public Normal As Vector3
    End Structure

    ''' <summary>
    ''' The flag the description was created with; True for closed solids such as 3D text.
    ''' </summary>
    Friend ReadOnly Property CullBack As Boolean
        Get
            Return Description.CullBack
        End Get
    End Property

    Friend ReadOnly Property Type As PrimitiveTopology
        Get
            Return m_Type
        End Get
    End Property

    Friend ReadOnly Property Binding As VertexBufferBinding
        Get
            Return m_Binding
        End Get
    End Property

    Friend ReadOnly Property Index() As Direct3D11.Buffer
        Get
            Return m_Index
        End Get
    End Property


End Class
