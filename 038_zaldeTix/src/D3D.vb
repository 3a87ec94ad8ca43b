' Defines Direct3D 11 and 9 interop declarations, plus a converter that turns Media Foundation
' frames backed by D3D11 into frames backed by D3D9 surfaces, using textures shared between the
' two devices. D3D11To9 creates its own hardware D3D11 device and wraps it in VCD3D11Device, which
' registers the device with a DXGI device manager and turns on multithread protection. Configure
' must run before ConvertFrame, because it builds the video processor and the frame pool that
' ConvertFrame locks on. Each pooled frame is one D3D9 texture opened on the D3D11 side, so the
' processor writes through the D3D11 view and consumers read the D3D9 surface wrapped in an
' IMFSample.
Imports zaldeTix.MediaFoundation
Imports System.Runtime.InteropServices

Public Class D3D11
    Public Const D3D11_SDK_VERSION As UInt32 = 7
    ''' <summary>
    ''' pFeatureLevels is null with a count of 0, so the runtime picks its default feature levels;
    ''' pFeatureLevel is passed as zero, so the chosen level is not returned.
    ''' </summary>
    Declare Function D3D11CreateDevice Lib "d3d11.dll" (pAdapter As IntPtr, DriverType As D3D_DRIVER_TYPE, Software As IntPtr, Flags As D3D11_CREATE_DEVICE_FLAG, pFeatureLevels As IntPtr, FeatureLevels As UInt32, SDKVersion As UInt32, ByRef ppDevice As IntPtr, pFeatureLevel As IntPtr, ByRef ppImmediateContext As IntPtr) As Integer
    ''' <summary>
    ''' Passed to OpenSharedResource so the shared D3D9 texture opens as an ID3D11Texture2D.
    ''' </summary>
    Public Shared IID_ID3D11Texture2D As New Guid("6f15aaf2-d208-4e89-9ab4-489535d34f9c")
End Class

Public Structure DXGI_RATIONAL
    Public Numerator As UInt32
    Public Denominator As UInt32

    ''' <summary>
    ''' Integer arguments are converted to UInt32, so a negative value raises an overflow exception;
    ''' 30000/1001 gives Numerator 30000 and Denominator 1001.
    ''' </summary>
    Public Sub New(num As Integer, den As Integer)
        Numerator = num
        Denominator = den
    End Sub
End Structure


Public Structure D3D11_VIDEO_PROCESSOR_COLOR_SPACE
    Public Value As UInt32

    ''' <summary>
    ''' Packs the fields into one word: usage at bit 0, rgb_range at bit 1, ycbcr_matrix at bit 2,
    ''' ycbcr_xvycc at bit 3 and nominal_range from bit 4 up. For example (0, 1, 1, 0, 2) gives 0 Or
    ''' 2 Or 4 Or 0 Or 32 = 38. Inputs are not masked, so a wide value overlaps the next field.
    ''' </summary>
    Public Sub New(usage As UInt32, rgb_range As UInt32, ycbcr_matrix As UInt32, ycbcr_xvycc As UInt32, nominal_range As UInt32)
        Value = usage
        Value = Value Or (rgb_range << 1)
        Value = Value Or (ycbcr_matrix << 2)
        Value = Value Or (ycbcr_xvycc << 3)
        Value = Value Or (nominal_range << 4)
    End Sub
End Structure

Public Class D3D11To9
    Inherits VCBase

    Private Class MFD3D11To9FramePool
        Inherits VCFramePool
        Public Sub New(frames As MFD3D11To9Frame())
            MyBase.New(frames)
        End Sub

        ''' <summary>
        ''' Releases the D3D11 source frame that ConvertFrame attached, and only then requeues the
        ''' frame, so the source stays alive until the converted frame is given back.
        ''' </summary>
        Public Overrides Sub ReturnFrame(f As VCFrame)
            Dim mmf As MFD3D11To9Frame = DirectCast(f, MFD3D11To9Frame)

            If mmf.SourceFrame IsNot Nothing Then
                mmf.SourceFrame.Release()
                mmf.SourceFrame = Nothing
            End If

            MyBase.ReturnFrame(f)
        End Sub
    End Class

    Private Class MFD3D11To9Frame
        Inherits MFD3D9Frame

        ''' <summary>
        ''' The surface pointer from GetSurfaceLevel and the texture pointer from OpenSharedResource
        ''' are both references this frame owns, and DisposeInternal releases them.
        ''' </summary>
        Private m_Surface9 As IntPtr
        Private m_Surface11 As IntPtr
        Private m_D3D11Frame As MFD3D11Frame

        Public Property SourceFrame As MFD3D11Frame
            Get
                Return m_D3D11Frame
            End Get
            Set(value As MFD3D11Frame)
                m_D3D11Frame = value
            End Set
        End Property

        Public ReadOnly Property Surface9 As IntPtr
            Get
                Return m_Surface9
            End Get
        End Property

        Public ReadOnly Property Surface11 As IntPtr
            Get
                Return m_Surface11
            End Get
        End Property

        Public Sub New(s As IMFSample, inf As VCVideoInfo, sfc9 As IntPtr, sfc11 As IntPtr)
            MyBase.New(s, inf)
            m_Surface9 = sfc9
            m_Surface11 = sfc11
        End Sub

        Protected Overrides Sub DisposeInternal()
            If m_Surface9 <> IntPtr.Zero Then
                Marshal.Release(m_Surface9)
                m_Surface9 = IntPtr.Zero
            End If

            If m_Surface11 <> IntPtr.Zero Then
                Marshal.Release(m_Surface11)
                m_Surface11 = IntPtr.Zero
            End If
            MyBase.DisposeInternal()
        End Sub
    End Class
    Private m_Device As VCD3D9Device
    Private m_Format As VCVideoInfo
    Private m_pDevice11 As IntPtr
    Private m_pContext11 As IntPtr
    Private m_Device11 As VCD3D11Device
    Private m_Proc As D3D11VideoProcessor
    Private m_PoolSize As Integer
    Private m_Pool As VCFramePool
    Private m_iDevice9 As IDirect3DDevice9
    Private m_iDevice11 As ID3D11Device

    Private Declare Function MFCreateDXSurfaceBuffer Lib "Evr.dll" (<MarshalAs(UnmanagedType.LPStruct)> riid As Guid, punkSurface As IntPtr, fBottomUpWhenLinear As UInt32, <MarshalAs(UnmanagedType.Interface)> ByRef ppBuffer As IMFMediaBuffer) As Integer

    Public ReadOnly Property Device As VCD3D11Device
        Get
            Return m_Device11
        End Get
    End Property

    Public ReadOnly Property Size As VCSize
        Get
            Return m_Format.Size
        End Get
    End Property

    ''' <summary>
    ''' Throws away any earlier pool and processor first, so calling Configure again rebuilds
    ''' everything for the new size. The processor's input and output sizes match, so it converts
    ''' without scaling. A poolSize of 0 leaves the pool empty, and ConvertFrame then adds frames on
    ''' demand.
    ''' </summary>
    Public Sub Configure(sz As VCSize, interval As Integer, rect As VCRectangle, poolSize As Integer)
        ClearPool()
        ClearProc()
        m_Format = New VCVideoInfo(0, VCVideoFormat.D3D9Surface, sz, interval, {sz.Width}, rect)
        m_PoolSize = poolSize

        m_Proc = New D3D11VideoProcessor(m_Device11, sz, sz)

        ' create a bunch of textures
        Dim poolList As New List(Of MFD3D11To9Frame)
        For j = 0 To m_PoolSize - 1
            poolList.Add(CreateFrame(sz))
        Next

        m_Pool = New MFD3D11To9FramePool(poolList.ToArray)
    End Sub

    ''' <summary>
    ''' Creates the D3D9 render-target texture with a shared handle in sh, opens that handle on the
    ''' D3D11 device, and wraps level 0 of the D3D9 texture in a one-buffer IMFSample.
    ''' </summary>
    Private Function CreateFrame(sz As VCSize) As MFD3D11To9Frame
        Dim tex9 As IDirect3DTexture9 = Nothing
        Dim sh As IntPtr = IntPtr.Zero

        ' Levels 1 and usage 1 (D3DUSAGE_RENDERTARGET) in the default pool, because a shared
        ' handle is required for OpenSharedResource.
        Dim hr = m_iDevice9.CreateTexture(sz.Width, sz.Height, 1, 1, D3DFORMAT.D3DFMT_X8R8G8B8, D3DPOOL.D3DPOOL_DEFAULT, tex9, sh)
        If hr <> 0 Then
            Throw New VCException("Could not create D3D9 Texture: " & Hex(hr))
        End If

        Try
            Dim pSurface9 As IntPtr
            hr = tex9.GetSurfaceLevel(0, pSurface9)
            If hr <> 0 Then
                Throw New VCException("Could not get D3D9 Surface: " & Hex(hr))
            End If

            Dim pTarget11 As IntPtr
            hr = m_iDevice11.OpenSharedResource(sh, D3D11.IID_ID3D11Texture2D, pTarget11)
            If hr <> 0 Then
                Throw New VCException("Could not open D3D11 Shared Surface: " & Hex(hr))
            End If

            Dim m As IMFSample = Nothing
            hr = MFExtern.MFCreateSample(m)
            If hr <> 0 Then
                Throw New VCException("Could not create MF Sample: " & Hex(hr))
            End If
            Dim mb As IMFMediaBuffer = Nothing
            ' set this to FALSE to flip the image vertically
            hr = MFCreateDXSurfaceBuffer(D3D9.IID_IDirect3DSurface9, pSurface9, 0, mb)
            If hr <> 0 Then
                Throw New VCException("Could not create DX Surface Buffer: " & Hex(hr))
            End If
            m.AddBuffer(mb)
            ' The sample holds its own reference to the buffer after AddBuffer, so the local RCW
            ' can be released.
            Marshal.ReleaseComObject(mb)

            Return New MFD3D11To9Frame(m, m_Format, pSurface9, pTarget11)
        Finally
            ' Runs on every path; the frame keeps only the surface and D3D11 texture pointers, not
            ' the texture object.
            Marshal.ReleaseComObject(tex9)
        End Try
    End Function

    Private Sub ClearPool()
        If m_Pool IsNot Nothing Then
            m_Pool.Dispose()
        End If
    End Sub

    Public Sub New(dev As VCD3D9Device)
        m_Device = dev

        ' BGRA and video support flags are requested; video support is what the D3D11 video
        ' processor needs.
        Dim hr = D3D11.D3D11CreateDevice(IntPtr.Zero, D3D_DRIVER_TYPE.D3D_DRIVER_TYPE_HARDWARE, IntPtr.Zero, D3D11_CREATE_DEVICE_FLAG.D3D11_CREATE_DEVICE_BGRA_SUPPORT Or D3D11_CREATE_DEVICE_FLAG.D3D11_CREATE_DEVICE_VIDEO_SUPPORT, IntPtr.Zero, 0, D3D11.D3D11_SDK_VERSION, m_pDevice11, IntPtr.Zero, m_pContext11)
        If hr <> 0 Then
            Throw New VCException("Could not create D3D11 device: " & Hex(hr))
        End If

        m_Device11 = New VCD3D11Device(m_pDevice11)

        ' These RCWs give the typed access used by CreateTexture and OpenSharedResource in
        ' CreateFrame.
        m_iDevice9 = Marshal.GetObjectForIUnknown(m_Device.ComPointer)
        m_iDevice11 = Marshal.GetObjectForIUnknown(m_Device11.ComPointer)
    End Sub

    ''' <summary>
    ''' Fails on a null m_Pool if Configure has not run. When no frame is queued, a new one is
    ''' created inside the lock and added, so under load the pool grows beyond poolSize. Nothing is
    ''' returned only if the pool still has no queued frame after that.
    ''' </summary>
    Public Function ConvertFrame(src As MFD3D11Frame) As MFD3D9Frame
        Dim frm As MFD3D11To9Frame = Nothing
        SyncLock m_Pool
            If m_Pool.QueueCount = 0 Then
                frm = CreateFrame(m_Format.Size)
                m_Pool.AddToPool(frm)
            End If
            If m_Pool.QueueCount > 0 Then
                frm = DirectCast(m_Pool.GetFrame(), MFD3D11To9Frame)
            End If
        End SyncLock

        If frm IsNot Nothing Then
            ' Keeps the source referenced until the pool's ReturnFrame releases it.
            frm.SourceFrame = src
            ' convert to DCP
            m_Proc.Process(src.GetBuffer(0).LockBuffer, frm.Surface11)
            src.GetBuffer(0).UnlockBuffer()

            frm.Timestamp = src.Timestamp
            frm.Duration = src.Duration

            Return frm
        End If
        Return Nothing
    End Function

    Private Sub ClearProc()
        If m_Proc IsNot Nothing Then
            m_Proc.Dispose()
            m_Proc = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Pool and processor go first because they use the devices; the D3D11 RCW and wrapper go
    ''' before the raw context and device references from D3D11CreateDevice. The D3D9 device passed
    ''' to the constructor is not disposed here.
    ''' </summary>
    Protected Overrides Sub DisposeInternal()
        ClearPool()
        ClearProc()

        If m_iDevice9 IsNot Nothing Then
            Marshal.ReleaseComObject(m_iDevice9)
            m_iDevice9 = Nothing
        End If

        If m_iDevice11 IsNot Nothing Then
            Marshal.ReleaseComObject(m_iDevice11)
            m_iDevice11 = Nothing
        End If

        If m_Device11 IsNot Nothing Then
            m_Device11.Dispose()
            m_Device11 = Nothing
        End If

        If m_pContext11 <> IntPtr.Zero Then
            Marshal.Release(m_pContext11)
            m_pContext11 = IntPtr.Zero
        End If

        If m_pDevice11 <> IntPtr.Zero Then
            Marshal.Release(m_pDevice11)
            m_pDevice11 = IntPtr.Zero
        End If

        MyBase.DisposeInternal()
    End Sub
End Class

Public Class D3D9
    Public Const D3DUSAGE_RENDERTARGET As UInt32 = &H1
    ''' <summary>
    ''' Used as the riid for MFCreateDXSurfaceBuffer when wrapping pooled D3D9 surfaces.
    ''' </summary>
    Public Shared IID_IDirect3DSurface9 As New Guid("0CFBAF3A-9FF6-429a-99B3-A2796AF8B89B")
    Public Shared IID_IDirect3DTexture9 As New Guid("85C31227-3DE5-4f00-9B3A-F11AC38C18B5")
End Class

Public Class VCD3D11Device
    Inherits VCDevice

    Private Declare Function MFCreateDXGIDeviceManager Lib "mfplat.dll" (ByRef resetToken As UInt32, <MarshalAs(UnmanagedType.Interface)> ByRef ppDeviceManager As Object) As Integer
    Private m_Com As IntPtr
    Private m_DevManager As IMFDXGIDeviceManager
    Private m_pDevManager As IntPtr
    Private m_ResetToken As UInt32
    Private m_DeviceHandle As IntPtr
    Private m_LockedDevice As IntPtr

    ''' <summary>
    ''' comPtr is stored without AddRef, so the caller must keep the device alive longer than this
    ''' wrapper, as D3D11To9 does. ResetDevice binds the device to the manager with the token it
    ''' returned, and the opened handle is what LockDevice and UnlockDevice use.
    ''' </summary>
    Public Sub New(comPtr As IntPtr)
        ' problem with this device on win7 - it crashes when used with libx264, in a  weird way...
        ' directly using the pixel shaders does the same.
        m_Com = comPtr
        Marshal.ThrowExceptionForHR(MFCreateDXGIDeviceManager(m_ResetToken, m_DevManager))
        Marshal.ThrowExceptionForHR(m_DevManager.ResetDevice(m_Com, m_ResetToken))
        Marshal.ThrowExceptionForHR(m_DevManager.OpenDeviceHandle(m_DeviceHandle))
        ' Raw IUnknown for native callers; the reference it adds is released in DisposeInternal.
        m_pDevManager = Marshal.GetIUnknownForObject(m_DevManager)

        ' set multithread protection
        Dim t As ID3D10Multithread = Marshal.GetObjectForIUnknown(comPtr)
        ' Multithread protection is enabled because the device is shared through the manager with
        ' other components.
        t.SetMultithreadProtected(1)
        Marshal.ReleaseComObject(t)
    End Sub

    Public Sub LockDevice()
        ' The last argument 1 makes the call wait until the device is free; the returned device
        ' pointer carries a reference that UnlockDevice releases.
        Marshal.ThrowExceptionForHR(m_DevManager.LockDevice(m_DeviceHandle, GetType(ID3D11Device).GUID, m_LockedDevice, 1)) ' block
    End Sub

    Public Sub UnlockDevice()
        ' Acts only once LockDevice has stored a device pointer; it drops that reference before
        ' unlocking the handle.
        If m_LockedDevice <> IntPtr.Zero Then
            Marshal.Release(m_LockedDevice)
            Marshal.ThrowExceptionForHR(m_DevManager.UnlockDevice(m_DeviceHandle, 0))
        End If
    End Sub

    Public ReadOnly Property DeviceManager As IntPtr
        Get
            Return m_pDevManager
        End Get
    End Property

    Public ReadOnly Property ComPointer As IntPtr
        Get
            Return m_Com
        End Get
    End Property

    Protected Overrides Sub DisposeInternal()
        If m_DevManager IsNot Nothing Then
            ' The device handle is closed before the manager it came from is released.
            If m_DeviceHandle <> IntPtr.Zero Then
                m_DevManager.CloseDeviceHandle(m_DeviceHandle)
            End If
            Marshal.ReleaseComObject(m_DevManager)
            m_DevManager = Nothing
        End If
        If m_pDevManager <> IntPtr.Zero Then
            Marshal.Release(m_pDevManager)
            m_pDevManager = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
End Class
