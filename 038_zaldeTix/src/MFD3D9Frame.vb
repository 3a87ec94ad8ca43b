' Builds a frame whose buffer is the Direct3D 9 surface behind the sample's first media buffer.
' The surface is fetched through Media Foundation's buffer service rather than from the buffer
' directly.
Imports System.Runtime.InteropServices
Imports zaldeTix.MediaFoundation

Public Class MFD3D9Frame
    Inherits MFD3DFrame

    ''' <summary>
    ''' Both Guids are marshalled as pointers to the structure. The surface comes back as a raw
    ''' IntPtr whose reference MFD3DBuffer takes over and later releases.
    ''' </summary>
    <DllImport("Mf.dll", EntryPoint:="MFGetService")>
    Private Shared Function MFGetService(<MarshalAs(UnmanagedType.Interface)> punkObject As Object, <[In], MarshalAs(UnmanagedType.LPStruct)> guidService As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> riid As Guid, ByRef ppvObject As IntPtr) As Int32
    End Function
    Public Sub New(s As IMFSample, info As VCVideoInfo)
        MyBase.New(s, info)

        Dim pBuffer As IntPtr
        Dim hr = MFGetService(m_Buffer.NativeBuffer, MFServices.MR_BUFFER_SERVICE, D3D9.IID_IDirect3DSurface9, pBuffer)
        If hr <> 0 Then
            Throw New VCException("Error retrieving D3D9 Surface from Frame: " & Hex(hr))
        Else
            m_SurfaceBuffer = New MFD3DBuffer(pBuffer)
        End If
    End Sub

End Class
