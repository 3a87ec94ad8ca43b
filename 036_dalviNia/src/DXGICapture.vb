' Captures one display through DXGI desktop duplication. The constructor creates a device on the
' display's adapter and, if that succeeds, a duplication plus a texture in the display mode's
' size. Capture copies each new frame into that texture. It then either maps the texture into two
' CPU buffers that take turns, or, with gpuCopy, fills a shared render target and returns its
' handle. When the duplication is lost, everything except the device and context is torn down, and
' IsInvalid becomes true. TestDXGI creates and frees the same objects once to check that
' duplication works for a display.
Imports System.Runtime.InteropServices
Public Class DXGICapture
    Inherits Win32CaptureBase

    ''' <summary>
    ''' m_Cursor is created in every case; when device creation fails, m_Output stays Nothing and
    ''' the capture reports itself invalid.
    ''' </summary>
    Public Sub New(s As DXGIDisplay, st As DesktopSettingsBase, Optional gpuCopy As Boolean = False)
        MyBase.New(s, st)

        m_Cursor = New GDICursor
        Dim ret As Int32 = CreateDevice(s, m_Device, m_Context)
        If ret = 0 Then
            CreateDuplicate(gpuCopy)
        End If

    End Sub

    ''' <summary>
    ''' With an explicit adapter, Direct3D 11 requires the driver type to be unknown; fixed flag
    ''' values are passed, no feature level list is given, and the HRESULT is returned.
    ''' </summary>
    Private Shared Function CreateDevice(s As DXGIDisplay, ByRef dev As ID3D11Device, ByRef ctx As ID3D11DeviceContext) As Int32
        Return D3D11Unmanaged.D3D11CreateDevice(s.Adapter, D3D_DRIVER_TYPE.D3D_DRIVER_TYPE_UNKNOWN, Nothing, 32, Nothing, 0, 7, dev, Nothing, ctx)
    End Function

    ''' <summary>
    ''' Rotated displays are rejected before any device work. True means a device was created and
    ''' DuplicateOutput succeeded on it; the Finally blocks release the duplication, the device and
    ''' the context after Return True.
    ''' </summary>
    Public Shared Function TestDXGI(s As DXGIDisplay) As Boolean
        If s.Rotation <> 0 Then Return False

        Dim dev As ID3D11Device = Nothing
        Dim ctx As ID3D11DeviceContext = Nothing

        Dim ret As Int32 = CreateDevice(s, dev, ctx)
        If ret = 0 Then
            Try
                Dim o As IDXGIOutputDuplication = GetOutputDuplication(dev, s)
                If o IsNot Nothing Then
                    Try
                        Return True
                    Finally
                        ReleaseOutputDuplication(o)
                    End Try
                End If
            Finally
                Marshal.ReleaseComObject(dev)
                Marshal.ReleaseComObject(ctx)
            End Try
        End If
        Return False
    End Function

    Private Shared Sub ReleaseOutputDuplication(ByVal [out] As IDXGIOutputDuplication)
        If [out] Is Nothing Then
            Return
        End If

        Marshal.ReleaseComObject([out])
    End Sub

    ''' <summary>
    ''' Returns Nothing when the display has no output or DuplicateOutput fails; the caller owns a
    ''' returned duplication and must release it.
    ''' </summary>
    Private Shared Function GetOutputDuplication(dev As ID3D11Device, s As DXGIDisplay) As IDXGIOutputDuplication

        If s.Output IsNot Nothing Then
            Dim ret As Int32
            Dim dout As IDXGIOutputDuplication = Nothing
            ret = s.Output.DuplicateOutput(dev, dout)
            If ret = 0 Then
                Return dout
            End If
        End If

        Return Nothing
    End Function

    ''' <summary>
    ''' Only the duplication is checked, so a failed construction or a DestroyDuplicate call both
    ''' make the capture invalid.
    ''' </summary>
    Public Overrides Function IsInvalid() As Boolean
        If m_Output Is Nothing Then
            Return True
        End If

        Return False
    End Function

    ''' <summary>
    ''' Releases every object that depends on the duplication and sets each field to Nothing, so a
    ''' second call does nothing; the device, context and GDI cursor are left for DisposeInternal.
    ''' The local buffers are freed and zeroed, so a later mapped Capture would allocate them again.
    ''' </summary>
    Private Sub DestroyDuplicate()

        If m_Output IsNot Nothing Then
            ReleaseOutputDuplication(m_Output)
            m_Output = Nothing
        End If

        If m_Staging IsNot Nothing Then
            Marshal.ReleaseComObject(m_Staging)
            m_Staging = Nothing
        End If

        If m_RenderTarget IsNot Nothing Then
            Marshal.ReleaseComObject(m_RenderTarget)
            m_RenderTarget = Nothing
        End If

        If m_RenderTargetCursor IsNot Nothing Then
            Marshal.ReleaseComObject(m_RenderTargetCursor)
            m_RenderTargetCursor = Nothing
        End If

        If m_GPUCursor IsNot Nothing Then
            m_GPUCursor.Dispose()
            m_GPUCursor = Nothing
        End If

        If m_LocalBuffer IsNot Nothing Then
            For n As Int32 = 0 To m_LocalBuffer.Length - 1
                If m_LocalBuffer(n) <> IntPtr.Zero Then
                    Marshal.FreeCoTaskMem(m_LocalBuffer(n))
                    m_LocalBuffer(n) = IntPtr.Zero
                End If
            Next
        End If

    End Sub

    ''' <summary>
    ''' Builds a BGRA texture in the duplication mode's size: a CPU-readable staging texture
    ''' normally, or a GPU-only default texture with gpuCopy. m_DefaultBox and m_Rectangle are set
    ''' only when that texture exists. With gpuCopy it also creates a shared render target, takes
    ''' its handle, and creates the GPU cursor and a second target.
    ''' </summary>
    Private Sub CreateDuplicate(gpuCopy As Boolean)
        Dim s As DXGIDisplay = m_Display
        m_Output = GetOutputDuplication(m_Device, s)
        Dim ret As Int32 = 0
        If m_Output IsNot Nothing Then
            Dim dm As New DXGI_OUTDUPL_DESC
            m_Output.GetDesc(dm)
            ' A zero width leaves m_Staging Nothing, so Capture returns Error.
            If dm.ModeDesc.Width > 0 Then
                Dim desc As New D3D11_TEXTURE2D_DESC
                desc.Width = dm.ModeDesc.Width
                desc.Height = dm.ModeDesc.Height
                desc.MipLevels = 1
                desc.ArraySize = 1
                desc.Format = DXGI_FORMAT.DXGI_FORMAT_B8G8R8A8_UNORM
                desc.SampleDesc = New DXGI_SAMPLE_DESC With {.Count = 1}
                desc.BindFlags = 0

                If gpuCopy Then
                    desc.Usage = D3D11_USAGE.D3D11_USAGE_DEFAULT
                    desc.CPUAccessFlags = 0
                Else
                    desc.Usage = D3D11_USAGE.D3D11_USAGE_STAGING
                    desc.CPUAccessFlags = D3D11_CPU_ACCESS_FLAG.D3D11_CPU_ACCESS_READ
                End If
                desc.MiscFlags = 0

                ret = m_Device.CreateTexture2D(desc, Nothing, m_Staging)
                If ret = 0 Then
                    m_DefaultBox.left = 0
                    m_DefaultBox.top = 0
                    m_DefaultBox.right = dm.ModeDesc.Width
                    m_DefaultBox.bottom = dm.ModeDesc.Height
                    ' back = 1 gives the box a depth of one slice, with front left at 0, so the
                    ' copy covers the whole 2D frame.
                    m_DefaultBox.back = 1
                    ' The display's scaled rectangle, later used to place the cursor.
                    m_Rectangle = s.GetRectangle()

                    If gpuCopy Then
                        desc.Usage = D3D11_USAGE.D3D11_USAGE_DEFAULT
                        desc.BindFlags = D3D11_BIND_FLAG.D3D11_BIND_RENDER_TARGET Or D3D11_BIND_FLAG.D3D11_BIND_SHADER_RESOURCE
                        desc.CPUAccessFlags = 0

                        ' The shared flag is what lets GetSharedHandle return the handle that
                        ' Capture hands out as Data.
                        desc.MiscFlags = D3D11_RESOURCE_MISC_FLAG.D3D11_RESOURCE_MISC_SHARED

                        ret = m_Device.CreateTexture2D(desc, Nothing, m_RenderTarget)
                        If ret = 0 Then
                            Dim sr As IDXGIResource = m_RenderTarget
                            ' The assignment above obtains the IDXGIResource interface through a
                            ' COM cast; the GPU cursor is created only when the handle was
                            ' obtained.
                            If sr.GetSharedHandle(m_SharedHandle) = 0 Then
                                m_GPUCursor = New D3D11Cursor(m_Device, m_Context)
                                ret = m_Device.CreateTexture2D(desc, Nothing, m_RenderTargetCursor)
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Waits up to one 30 fps frame for the next desktop image. The image is copied into the staging
    ''' texture, mapped, and copied into the local buffer that did not hold the last frame, so the
    ''' other buffer is DataPrev. A lost duplication leaves the capture invalid, and the update thread
    ''' creates it again. With gpuCopy, Data is the shared handle of the render target instead.
    ''' </summary>
    Public Overrides Function Capture(ByRef d As DesktopCaptureData, r As Rectangle) As DesktopCaptureResult
        If m_Output Is Nothing OrElse m_Staging Is Nothing Then Return DesktopCaptureResult.Error

        Dim fi As New DXGI_OUTDUPL_FRAME_INFO
        Dim res As ID3D11Texture2D = Nothing
        ' A timeout means no new frame within the wait and is reported as RegionNotReady, not as
        ' an error.
        Dim ret As Int32 = m_Output.AcquireNextFrame(33, fi, res)
        If ret = DXGI_ERROR_WAIT_TIMEOUT Then Return DesktopCaptureResult.RegionNotReady
        ' These two codes mean the duplication itself is unusable, so it is destroyed; any other
        ' failure leaves it in place for the next call.
        If ret = DXGI_ERROR_ACCESS_LOST Or ret = DXGI_ERROR_INVALID_CALL Then
            DestroyDuplicate()
            Return DesktopCaptureResult.Error
        End If
        If ret <> 0 Then Return DesktopCaptureResult.Error

        Try
            ' Both times are zero when neither the image nor the pointer changed.
            If fi.LastPresentTime = 0 And fi.LastMouseUpdateTime = 0 Then Return DesktopCaptureResult.RegionNotReady
            ' The times are stored only when reported, so a zero never overwrites an earlier
            ' value.
            If fi.LastPresentTime <> 0 Then m_LastPresentTime = fi.LastPresentTime
            If fi.LastMouseUpdateTime <> 0 Then m_LastMouseTime = fi.LastMouseUpdateTime
            ' Copies the full-size box into the staging texture at its origin; this has to happen
            ' before ReleaseFrame, because the frame texture belongs to the duplication until
            ' then.
            m_Context.CopySubresourceRegion(m_Staging, 0, 0, 0, 0, res, 0, m_DefaultBox)
        Finally
            ' Also runs on the RegionNotReady return above, so every acquired frame is released.
            If res IsNot Nothing Then Marshal.ReleaseComObject(res)
            m_Output.ReleaseFrame()
        End Try

        ' The frame size is the duplication mode size kept in the box.
        Dim full As New Size(m_DefaultBox.right, m_DefaultBox.bottom)
        ' With gpuCopy the staging texture is a default texture that cannot be mapped, so the
        ' image goes to the shared render target, either with the cursor drawn by the GPU cursor
        ' or as a plain copy; r is not applied on this path.
        If m_GPUCursor IsNot Nothing Then
            If m_Settings.ShowCursor Then
                m_GPUCursor.Draw(m_Staging, m_RenderTarget, m_Rectangle)
            Else
                m_Context.CopyResource(m_RenderTarget, m_Staging)
            End If
            ' Data is the shared handle rather than pixel memory, with stride 0 and a zero
            ' previous pointer.
            d.Data = m_SharedHandle
            d.DataPrev = IntPtr.Zero
            d.Stride = 0
            d.Size = full
            Return DesktopCaptureResult.Completed
        End If

        Dim mapped As New D3D11_MAPPED_SUBRESOURCE
        ' A failed Map returns Error with the buffers untouched.
        If m_Context.Map(m_Staging, 0, D3D11_MAP.D3D11_MAP_READ, 0, mapped) <> 0 Then Return DesktopCaptureResult.Error
        Dim stride As Int32 = mapped.RowPitch
        Try
            ' Both buffers are allocated on the first mapped frame as RowPitch times height, e.g.
            ' 7680 by 1080 gives 8294400 bytes each; they are not resized afterwards, so the row
            ' pitch must stay the same while they exist.
            If m_LocalBuffer(0) = IntPtr.Zero Then
                For n As Int32 = 0 To m_LocalBuffer.Length - 1
                    m_LocalBuffer(n) = Marshal.AllocCoTaskMem(stride * full.Height)
                Next
            End If
            ' Slot 0 receives this frame; slot 1 keeps the last one.
            Dim prev As IntPtr = m_LocalBuffer(0)
            m_LocalBuffer(0) = m_LocalBuffer(1)
            m_LocalBuffer(1) = prev
            ' Copies whole rows including any padding, so the Stride reported below matches the
            ' buffer layout.
            Kernel32.CopyMemory(m_LocalBuffer(0), mapped.pData, stride * full.Height)
        Finally
            ' Unmap runs even when allocation or the copy throws.
            m_Context.Unmap(m_Staging, 0)
        End Try

        If m_Settings.ShowCursor Then
            ' The GDI cursor is drawn into the CPU copy after unmapping, positioned against
            ' m_Rectangle.
            m_Cursor.Draw(m_LocalBuffer(0), stride, m_Rectangle)
        End If

        ' A non-empty r is a display-relative part of the frame.
        Dim offset As Int32 = 0
        If r <> Rectangle.Empty Then
            ' For example, r at X 10, Y 20 with a stride of 7680 gives 20*7680 + 10*4 = 153640
            ' bytes; both pointers get the same offset, and Stride stays the full row pitch so
            ' rows of the part are still walked correctly.
            offset = r.Y * stride + r.X * 4
            full = r.Size
        End If
        d.Data = New IntPtr(m_LocalBuffer(0).ToInt64 + offset)
        d.DataPrev = New IntPtr(m_LocalBuffer(1).ToInt64 + offset)
        d.Stride = stride
        d.Size = full
        Return DesktopCaptureResult.Completed
    End Function

    ''' <summary>
    ''' Duplication objects are released first, then the context before the device, then the GDI
    ''' cursor.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        DestroyDuplicate()

        If m_Context IsNot Nothing Then
            Marshal.ReleaseComObject(m_Context)
            m_Context = Nothing
        End If

        If m_Device IsNot Nothing Then
            Marshal.ReleaseComObject(m_Device)
            m_Device = Nothing
        End If

        If m_Cursor IsNot Nothing Then
            m_Cursor.Dispose()
            m_Cursor = Nothing
        End If
    End Sub

    Private m_Device As ID3D11Device
    Private m_Context As ID3D11DeviceContext
    Private m_Output As IDXGIOutputDuplication
    Private m_Staging As ID3D11Texture2D
    Private m_LastPresentTime As Int64 = 0
    Private m_LastMouseTime As Int64 = 0
    Private m_Cursor As GDICursor


    ''' <summary>
    ''' Declares two slots; both are allocated together and stay IntPtr.Zero until the first mapped
    ''' Capture.
    ''' </summary>
    Private m_LocalBuffer(1) As IntPtr
    ''' <summary>
    ''' Source box covering the full mode size; its right and bottom also give the frame size in
    ''' Capture.
    ''' </summary>
    Private m_DefaultBox As New D3D11_BOX()
    Private m_Rectangle As Rectangle
    ''' <summary>
    ''' Holds a value only after GetSharedHandle succeeded in gpuCopy mode.
    ''' </summary>
    Private m_SharedHandle As IntPtr


    ''' <summary>
    ''' As hexadecimal literals these are negative Int32 values, matching the HRESULT that
    ''' AcquireNextFrame returns.
    ''' </summary>
    Private Const DXGI_ERROR_ACCESS_LOST As Int32 = &H887A0026
    Private Const DXGI_ERROR_INVALID_CALL As Int32 = &H887A0001
    Private Const DXGI_ERROR_WAIT_TIMEOUT As Int32 = &H887A0027



    ''' <summary>
    ''' Set only with gpuCopy and a shared handle; when it is not Nothing, Capture takes the GPU
    ''' path.
    ''' </summary>
    Private m_GPUCursor As D3D11Cursor
    Private m_RenderTarget As ID3D11Texture2D
    Private m_RenderTargetCursor As ID3D11Texture2D

End Class
