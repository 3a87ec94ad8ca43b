''' <summary>
''' Wraps a raw IDXGIOutputDuplication COM pointer and calls three of its native methods (GetDesc,
''' AcquireNextFrame and ReleaseFrame) through delegates built from function pointers read out of
''' the object's vtable. The constructor resolves all three pointers once. Each later call passes
''' the stored interface pointer as the explicit first argument. Dispose releases one reference on
''' that pointer, so the wrapper owns the reference it is given.
''' </summary>
Public Class DXGIOutputDuplicationWrapper
    Implements IDXGIOutputDuplication
    Implements IDisposable

    ''' <summary>
    ''' COM interface pointer whose first pointer-sized word holds the vtable address; it is zeroed
    ''' after release so a repeated Dispose cannot release it twice.
    ''' </summary>
    Private m_I As IntPtr
    Private m_pAcquireNextFrame As IntPtr
    Private m_pGetDesc As IntPtr
    Private m_pReleaseFrame As IntPtr
    Private m_AcquireNextFrame As AcquireNextFrameDelegate
    Private m_GetDesc As GetDescDelegate
    Private m_ReleaseFrame As ReleaseFrameDelegate
    Private disposedValue As Boolean

    ''' <summary>
    ''' Each delegate takes the interface pointer first because native COM methods receive the
    ''' object as an explicit this argument.
    ''' </summary>
    Private Delegate Function AcquireNextFrameDelegate(p As IntPtr, TimeoutInMilliseconds As UInt32, ByRef pFrameInfo As DXGI_OUTDUPL_FRAME_INFO, ByRef ppDesktopResource As ID3D11Texture2D) As Integer
    Private Delegate Function GetDescDelegate(p As IntPtr, ByRef pDesc As DXGI_OUTDUPL_DESC) As Integer
    Private Delegate Function ReleaseFrameDelegate(p As IntPtr) As Integer

    Sub New(p As IntPtr)
        m_I = p
        ' The vtable starts with IUnknown's three methods at slots 0–2 and IDXGIObject's four at
        ' slots 3–6, so the duplication methods begin at slot 7.
        Dim pVTable As IntPtr = Runtime.InteropServices.Marshal.ReadIntPtr(m_I)

        '#define DUPLICATEOUTPUT_GETDESC		7
        '#define DUPLICATEOUTPUT_ACQUIRENEXTFRAME		8
        '#define DUPLICATEOUTPUT_RELEASEFRAME		14

        m_pGetDesc = Runtime.InteropServices.Marshal.ReadIntPtr(pVTable, System.IntPtr.Size * 7)
        ' Each slot is IntPtr.Size bytes wide: on 64-bit, slot 8 is read at byte 8*8 = 64, and on
        ' 32-bit at byte 32.
        m_pAcquireNextFrame = Runtime.InteropServices.Marshal.ReadIntPtr(pVTable, System.IntPtr.Size * 8)
        m_pReleaseFrame = Runtime.InteropServices.Marshal.ReadIntPtr(pVTable, System.IntPtr.Size * 14)

        ' Each delegate signature must match the native parameter layout exactly, or the call
        ' misreads its arguments.
        m_GetDesc = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(m_pGetDesc, GetType(GetDescDelegate)), GetDescDelegate)
        m_AcquireNextFrame = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(m_pAcquireNextFrame, GetType(AcquireNextFrameDelegate)), AcquireNextFrameDelegate)
        m_ReleaseFrame = CType(Runtime.InteropServices.Marshal.GetDelegateForFunctionPointer(m_pReleaseFrame, GetType(ReleaseFrameDelegate)), ReleaseFrameDelegate)
    End Sub

    Public Function AcquireNextFrame(TimeoutInMilliseconds As UInteger, ByRef pFrameInfo As DXGI_OUTDUPL_FRAME_INFO, ByRef ppDesktopResource As ID3D11Texture2D) As Integer Implements IDXGIOutputDuplication.AcquireNextFrame
        ' Returns the native HRESULT unchanged; an acquired frame stays held until ReleaseFrame is
        ' called.
        Return m_AcquireNextFrame(m_I, TimeoutInMilliseconds, pFrameInfo, ppDesktopResource)
    End Function

    Public Sub GetDesc(ByRef pDesc As DXGI_OUTDUPL_DESC) Implements IDXGIOutputDuplication.GetDesc
        m_GetDesc(m_I, pDesc)
    End Sub

    Public Function GetFrameDirtyRects() As Integer Implements IDXGIOutputDuplication.GetFrameDirtyRects
    End Function

    Public Function GetFrameMoveRects() As Integer Implements IDXGIOutputDuplication.GetFrameMoveRects
    End Function

    Public Function GetFramePointerShape() As Integer Implements IDXGIOutputDuplication.GetFramePointerShape
    End Function

    Public Function GetPrivateData() As Integer Implements IDXGIOutputDuplication.GetPrivateData
    End Function

    Public Function MapDesktopSurface(ByRef pLockedRect As IntPtr) As Integer Implements IDXGIOutputDuplication.MapDesktopSurface
    End Function

    Public Function ReleaseFrame() As Integer Implements IDXGIOutputDuplication.ReleaseFrame
        ' Gives back the frame from the last successful AcquireNextFrame so that another frame can
        ' be acquired.
        Return m_ReleaseFrame(m_I)
    End Function

    Public Function SetParent() As Integer Implements IDXGIOutputDuplication.SetParent
    End Function

    Public Function SetPrivateData() As Integer Implements IDXGIOutputDuplication.SetPrivateData
    End Function

    Public Function SetPrivateDataInterface() As Integer Implements IDXGIOutputDuplication.SetPrivateDataInterface
    End Function

    Public Function UnMapDesktopSurface() As Integer Implements IDXGIOutputDuplication.UnMapDesktopSurface
    End Function

    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            ' The zero check and disposedValue both prevent a second Release on the same pointer.
            If (m_I <> System.IntPtr.Zero) Then
                System.Runtime.InteropServices.Marshal.Release(m_I)
                m_I = System.IntPtr.Zero
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in 'Dispose(disposing As Boolean)' method
        Dispose(disposing:=True)
        GC.SuppressFinalize(Me)
    End Sub
End Class
