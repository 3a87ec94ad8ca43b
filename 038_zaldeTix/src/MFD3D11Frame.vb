' Builds a frame whose buffer is the Direct3D 11 texture behind the sample's first media buffer,
' obtained through IMFDXGIBuffer. A failing HRESULT aborts construction with a VCException that
' shows the code in hex.
Imports zaldeTix.MediaFoundation

Public Class MFD3D11Frame
    Inherits MFD3DFrame


    Public Sub New(s As IMFSample, info As VCVideoInfo)
        MyBase.New(s, info)

        ' The COM cast throws if the sample's buffer does not expose IMFDXGIBuffer.
        Dim dxgibuf = CType(m_Buffer.NativeBuffer, IMFDXGIBuffer)

        Dim pBuffer As IntPtr
        Dim hr = dxgibuf.GetResource(D3D11.IID_ID3D11Texture2D, pBuffer)
        If hr <> 0 Then
            Throw New VCException("Error retrieving D3D11 Surface from Frame: " & Hex(hr))
        Else
            m_SurfaceBuffer = New MFD3DBuffer(pBuffer)
        End If
    End Sub
End Class
