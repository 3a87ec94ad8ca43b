''' <summary>
''' Composites the mouse cursor onto a copy of a Direct3D 11 texture. The constructor creates one
''' 128x128 staging texture. Draw asks GDICursor for a cursor state inside the region, copies the
''' source pixels under the cursor into that staging texture, and maps it so EndDraw can paint the
''' cursor into CPU memory. It then copies the whole source into the destination and pastes the
''' patched block back at the cursor position. Without a cursor state, Draw only copies source to
''' destination.
''' </summary>
Public Class D3D11Cursor
    Implements IDisposable

    Private m_Device As ID3D11Device
    Private m_Cursor As GDICursor = New GDICursor
    Private m_Staging As ID3D11Texture2D
    Private m_Context As ID3D11DeviceContext

    Public Sub New(dev As ID3D11Device, ctx As ID3D11DeviceContext)
        m_Device = dev
        m_Context = ctx
        Dim t As New D3D11_TEXTURE2D_DESC
        t.Width = 128
        t.Height = 128
        t.MipLevels = 1
        t.ArraySize = 1
        t.Format = DXGI_FORMAT.DXGI_FORMAT_B8G8R8A8_UNORM
        t.SampleDesc = New DXGI_SAMPLE_DESC() With {.Count = 1}
        t.Usage = D3D11_USAGE.D3D11_USAGE_STAGING
        t.BindFlags = 0
        ' 0x30000 combines the D3D11 CPU read (0x20000) and write (0x10000) access flags, which
        ' the read-write Map in Draw needs.
        t.CPUAccessFlags = &H30000
        t.MiscFlags = 0
        Dim err1 As Integer = dev.CreateTexture2D(t, IntPtr.Zero, m_Staging)
    End Sub

    Public Sub Draw(src As ID3D11Texture2D, dst As ID3D11Texture2D, rgn As Rectangle)
        Dim cursorState As GDICursor.GDICursorState = m_Cursor.BeginDraw(rgn)
        If cursorState Is Nothing = False Then
            Dim box As New D3D11_BOX
            ' Point and Size are structures, so sp keeps the original cursor position even after
            ' the clamping below changes cursorState.Location.
            Dim sp As Point = cursorState.Location, ss As Size = cursorState.DrawSize
            box.left = sp.X
            box.top = sp.Y
            box.right = ss.Width + box.left
            box.bottom = ss.Height + box.top
            ' A 2D copy still needs a one-slice depth range, front 0 to back 1.
            box.back = 1
            m_Context.CopySubresourceRegion(m_Staging, 0, 0, 0, 0, src, 0, box)
            Dim mapped As New D3D11_MAPPED_SUBRESOURCE
            Dim err1 As Integer = m_Context.Map(m_Staging, 0, D3D11_MAP.D3D11_MAP_READ_WRITE, 0, mapped)
            If err1 = 0 Then
                Try
                    ' Positive offsets become 0 and negative ones stay, e.g. (50, -4) becomes (0,
                    ' -4).
                    If cursorState.Location.X > 0 Then cursorState.Location.X = 0
                    If cursorState.Location.Y > 0 Then cursorState.Location.Y = 0
                    m_Cursor.EndDraw(cursorState, mapped.pData, mapped.RowPitch)
                Finally
                    m_Context.Unmap(m_Staging, 0)
                End Try
                ' The full copy must come before the paste below, or it would overwrite the cursor
                ' patch.
                m_Context.CopyResource(dst, src)
                box.left = 0
                box.top = 0
                box.right = ss.Width
                box.bottom = ss.Height
                m_Context.CopySubresourceRegion(dst, 0, sp.X, sp.Y, 0, m_Staging, 0, box)
            End If
        Else
            m_Context.CopyResource(dst, src)
        End If
    End Sub

#Region "IDisposable Support"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' Runs whether or not disposing is True, because both members wrap native resources.
            If m_Staging Is Nothing = False Then
                System.Runtime.InteropServices.Marshal.ReleaseComObject(m_Staging)
                m_Staging = Nothing
            End If
            If m_Cursor Is Nothing = False Then
                m_Cursor.Dispose()
                m_Cursor = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

End Class

''' <summary>
''' Holds the native entry point and version constant used to create a Direct3D 11 device and its
''' immediate context.
''' </summary>
Public Class D3D11Unmanaged

    Declare Function D3D11CreateDevice Lib "d3d11.dll" (pAdapter As IDXGIAdapter, DriverType As D3D_DRIVER_TYPE, Software As IntPtr, Flags As UInt32,
    pFeatureLevels As IntPtr, FeatureLevels As UInt32, SDKVersion As UInt32, ByRef ppDevice As ID3D11Device,
    pFeatureLevel As IntPtr, ByRef ppImediateContext As ID3D11DeviceContext) As Integer

    Public Const D3D11_SDK_VERSION As UInteger = 7

End Class
