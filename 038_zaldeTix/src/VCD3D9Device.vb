''' <summary>
''' Wraps a Direct3D 9 device pointer in a DXVA2 device manager so media components can share the
''' device. The constructor creates the manager, binds the device to it with the returned reset
''' token, then obtains a raw interface pointer exposed as DeviceManager. DisposeInternal releases
''' both the runtime wrapper and that raw pointer.
''' </summary>
Public Class VCD3D9Device
    Inherits VCDevice

    Public Sub New(ByVal comPtr As IntPtr)
        m_Com = comPtr
        Dim f As Integer = DXVA2CreateDirect3DDeviceManager9(m_ResetToken, m_DevManager)
        ' A failing HRESULT becomes an exception, stopping construction at that step.
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(f)

        ' The reset token from creation must accompany ResetDevice for the manager to accept the
        ' device.
        f = m_DevManager.ResetDevice(m_Com, m_ResetToken)
        Runtime.InteropServices.Marshal.ThrowExceptionForHR(f)

        ' GetIUnknownForObject adds a reference, released at once after QueryInterface adds its
        ' own reference held in m_pDevManager.
        Dim pUnk As IntPtr = System.Runtime.InteropServices.Marshal.GetIUnknownForObject(m_DevManager)
        Dim IID_IDirect3DDeviceManager9 As System.Guid = GetType(IDirect3DDeviceManager9).GUID
        System.Runtime.InteropServices.Marshal.QueryInterface(pUnk, IID_IDirect3DDeviceManager9, m_pDevManager)
        Runtime.InteropServices.Marshal.Release(pUnk)
    End Sub

    Public ReadOnly Property DeviceManager As IntPtr
        Get
            Return m_pDevManager
        End Get
    End Property

    Public ReadOnly Property ComPointer As Object
        Get
            Return m_Com
        End Get
    End Property

    Private m_Com As IntPtr
    Private m_DevManager As IDirect3DDeviceManager9
    Private m_pDevManager As IntPtr
    Private m_ResetToken As UInt32

#Region "Imports"
    <System.Runtime.InteropServices.DllImport("Dxva2.dll", EntryPoint:="DXVA2CreateDirect3DDeviceManager9")>
    Private Shared Function DXVA2CreateDirect3DDeviceManager9(ByRef pResetToken As UInt32, <Runtime.InteropServices.MarshalAs(Runtime.InteropServices.UnmanagedType.Interface)> ByRef ppDeviceManager As Object) As Integer
    End Function
#End Region

#Region "Close"
    Protected Overrides Sub DisposeInternal()
        ' The runtime wrapper and the raw interface pointer each hold their own reference, so each
        ' is released separately.
        If Not m_DevManager Is Nothing Then
            Runtime.InteropServices.Marshal.ReleaseComObject(m_DevManager)
            m_DevManager = Nothing
        End If
        If m_pDevManager <> IntPtr.Zero Then
            System.Runtime.InteropServices.Marshal.Release(m_pDevManager)
            m_pDevManager = IntPtr.Zero
        End If
        MyBase.DisposeInternal()
    End Sub
#End Region
End Class
