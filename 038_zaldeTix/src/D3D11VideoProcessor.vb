' Converts and scales one GPU texture into another with the Direct3D 11 video processor. The
' constructor gets the device, its immediate context and their video interfaces from the wrapped
' device pointer. It also creates a 32x32 CPU-readable staging texture, builds a processor
' enumerator and a processor for fixed input and output sizes, and picks a stream color space from
' the input height. Process creates input and output views, runs one blt, releases the views, then
' copies a corner of the output to the staging texture and maps it. DisposeInternal releases the
' staging texture, processor, enumerator, context and device.
Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes
Public Class D3D11VideoProcessor
    Inherits VCBase

    Private m_VCDevice As VCD3D11Device
    Private m_Device As ID3D11Device
    Private m_DeviceContext As ID3D11DeviceContext
    Private m_VideoDevice As ID3D11VideoDevice
    Private m_VideoEnum As ID3D11VideoProcessorEnumerator
    Private m_VideoProc As ID3D11VideoProcessor
    Private m_VideoContext As ID3D11VideoContext
    Private m_ColorSpace As D3D11_VIDEO_PROCESSOR_COLOR_SPACE

    Private m_Staging As IntPtr
    Private m_DXGIStaging As IDXGISurface
    Public Sub New(dev As VCD3D11Device, inputSize As VCSize, outputSize As VCSize)

        m_VCDevice = dev
        m_Device = Marshal.GetObjectForIUnknown(dev.ComPointer)
        ' Assigning to an interface of another type is a COM cast, so the device must support the
        ' video interfaces or the cast throws; the same holds for the context below.
        m_VideoDevice = m_Device

        m_Device.GetImmediateContext(m_DeviceContext)
        m_VideoContext = m_DeviceContext


        ' The staging texture only receives a 32x32 copy of each output in Process. Its CPU read
        ' access is what allows it to be mapped.
        Dim ldesc = New D3D11_TEXTURE2D_DESC()
        ldesc.Width = 32
        ldesc.Height = 32
        ldesc.Format = DXGI_FORMAT.DXGI_FORMAT_B8G8R8X8_UNORM
        ldesc.MipLevels = 1
        ldesc.ArraySize = 1
        ldesc.SampleDesc.Count = 1
        ldesc.Usage = D3D11_USAGE.D3D11_USAGE_STAGING
        ldesc.BindFlags = 0
        ldesc.CPUAccessFlags = D3D11_CPU_ACCESS_FLAG.D3D11_CPU_ACCESS_READ
        ' CreateTexture2D returns a raw pointer. It is wrapped as a DXGI surface for mapping and
        ' released separately in DisposeInternal.
        Dim hr As Integer = m_Device.CreateTexture2D(ldesc, IntPtr.Zero, m_Staging)
        If hr <> 0 Then
            Throw New VCException("Could not create staging texture: " + Hex(hr))
        End If
        m_DXGIStaging = Marshal.GetObjectForIUnknown(m_Staging)

        Dim contentDesc As New D3D11_VIDEO_PROCESSOR_CONTENT_DESC
        ' Both frame rates are fixed at 30/1 whatever the source, while the sizes from the
        ' arguments stay fixed for the life of the instance.
        contentDesc.InputFrameRate = New DXGI_RATIONAL(30, 1)
        contentDesc.InputWidth = inputSize.Width
        contentDesc.InputHeight = inputSize.Height
        contentDesc.InputFrameFormat = D3D11_VIDEO_FRAME_FORMAT.D3D11_VIDEO_FRAME_FORMAT_PROGRESSIVE
        contentDesc.OutputWidth = outputSize.Width
        contentDesc.OutputHeight = outputSize.Height
        contentDesc.OutputFrameRate = New DXGI_RATIONAL(30, 1)
        contentDesc.Usage = D3D11_VIDEO_USAGE.D3D11_VIDEO_USAGE_PLAYBACK_NORMAL


        hr = m_VideoDevice.CreateVideoProcessorEnumerator(contentDesc, m_VideoEnum)
        If hr <> 0 Then
            Throw New VCException("Could not create D3D11 Video Enumerator: " + Hex(hr))
        End If

        ' Rate-conversion index 0 selects the enumerator's first rate-conversion capability.
        hr = m_VideoDevice.CreateVideoProcessor(m_VideoEnum, 0, m_VideoProc)
        If hr <> 0 Then
            Throw New VCException("Could not create D3D11 Video Processor: " + Hex(hr))
        End If
        ' Color space follows the input height: below 720 is BT601, 720 to 2159 is BT709, and 2160
        ' or more is BT2020. For example, 1080 gives BT709.
        Dim colorSpace = VCColorSpace.BT601
        If inputSize.Height >= 720 Then
            colorSpace = VCColorSpace.BT709
            If inputSize.Height >= 2160 Then
                colorSpace = VCColorSpace.BT2020
            End If
        End If
        ' BT709 and BT2020 both set the third argument to 1, and BT601 leaves it at 0; so 480
        ' lines give 0 and 2160 lines give 1.
        Dim bt2020 As UInteger = 0
        If colorSpace = VCColorSpace.BT709 OrElse colorSpace = VCColorSpace.BT2020 Then
            bt2020 = 1
        End If
        m_ColorSpace = New D3D11_VIDEO_PROCESSOR_COLOR_SPACE(0, 0, bt2020, 0, 0)

    End Sub
    Protected Overrides Sub DisposeInternal()
        ' Releases the DXGI wrapper before the raw staging pointer it was made from, the processor
        ' before its enumerator, and the context before the device.
        If m_DXGIStaging IsNot Nothing Then
            Marshal.ReleaseComObject(m_DXGIStaging)
            m_DXGIStaging = Nothing
        End If


        ' m_Staging is a raw interface pointer from CreateTexture2D, so it needs Marshal.Release
        ' rather than ReleaseComObject.
        If m_Staging <> IntPtr.Zero Then
            Marshal.Release(m_Staging)
            m_Staging = IntPtr.Zero
        End If


        If m_VideoProc IsNot Nothing Then
            Marshal.ReleaseComObject(m_VideoProc)
            m_VideoProc = Nothing
        End If

        If m_VideoEnum IsNot Nothing Then
            Marshal.ReleaseComObject(m_VideoEnum)
            m_VideoEnum = Nothing
        End If

        If m_DeviceContext IsNot Nothing Then
            Marshal.ReleaseComObject(m_DeviceContext)
            m_DeviceContext = Nothing
        End If
        If m_Device IsNot Nothing Then
            Marshal.ReleaseComObject(m_Device)
            m_Device = Nothing
        End If
        MyBase.DisposeInternal()
    End Sub

    ''' <summary>
    ''' src and dst are native texture pointers, and both must be non-null. Views are created and
    ''' released on every call, so src and dst may change from call to call.
    ''' </summary>
    Public Sub Process(src As IntPtr, dst As IntPtr)
        If src = IntPtr.Zero Then
            Throw New VCException("Source Pointer required.")
        End If
        If dst = IntPtr.Zero Then
            Throw New VCException("Destination Pointer required.")
        End If

        Dim hr As Integer

        Dim rv As ID3D11VideoProcessorOutputView = Nothing
        Dim rvDesc As New D3D11_VIDEO_PROCESSOR_OUTPUT_VIEW_DESC
        rvDesc.ViewDimension = D3D11_VPOV_DIMENSION.D3D11_VPOV_DIMENSION_TEXTURE2D
        rvDesc.Texture2D.ArraySize = 0
        rvDesc.Texture2D.FirstArraySlice = 0
        rvDesc.Texture2D.MipSlice = 0
        Dim inputView As ID3D11VideoProcessorInputView = Nothing

        Dim inputDesc As New D3D11_VIDEO_PROCESSOR_INPUT_VIEW_DESC
        inputDesc.ViewDimension = D3D11_VPIV_DIMENSION.D3D11_VPIV_DIMENSION_TEXTURE2D
        inputDesc.Texture2D.MipSlice = 0
        inputDesc.Texture2D.ArraySlice = 0
        inputDesc.FourCC = 0

        ' The output view is created first and released in the outer Finally, so it is freed even
        ' when input-view creation or the blt throws.
        hr = m_VideoDevice.CreateVideoProcessorOutputView(dst, m_VideoEnum, rvDesc, rv)
        If hr <> 0 Then
            Throw New VCException("Could not create D3D11 Video Output View: " + Hex(hr))
        End If
        Try

            hr = m_VideoDevice.CreateVideoProcessorInputView(src, m_VideoEnum, inputDesc, inputView)
            If hr <> 0 Then
                Throw New VCException("Could not create D3D11 Video Input View: " + Hex(hr))
            End If

            Try

                ' A success code that still returns a null view is treated as a failure.
                If inputView Is Nothing Then
                    Throw New VCException("Could not map input view.")
                End If
                If rv Is Nothing Then
                    Throw New VCException("Could not map output view.")
                End If

                ' One enabled stream at index 0 carries src, and its color space is set again on
                ' every call before the blt.
                Dim streams As D3D11_VIDEO_PROCESSOR_STREAM() = New D3D11_VIDEO_PROCESSOR_STREAM(0) {}
                With streams(0)
                    .Enable = 1
                    .pInputSurface = inputView

                End With
                m_VideoContext.VideoProcessorSetStreamColorSpace(m_VideoProc, 0, m_ColorSpace)

                ' Output frame 0 and stream count 1 match the one-element streams array.
                hr = m_VideoContext.VideoProcessorBlt(m_VideoProc, rv, 0, 1, streams)
                If hr <> 0 Then
                    Throw New VCException("Could not process surfaces: " + Hex(hr))
                End If

            Finally
                Marshal.ReleaseComObject(inputView)
            End Try
        Finally
            Marshal.ReleaseComObject(rv)
        End Try

        ' Copy to staging Texture
        Dim box As New D3D11_BOX
        ' The box is 32x32, matching the staging texture, so only the top-left corner of dst is
        ' copied.
        box.top = 0
        box.left = 0
        box.right = 32
        box.bottom = 32
        box.front = 0
        box.back = 1
        m_DeviceContext.CopySubresourceRegion(m_Staging, 0, 0, 0, 0, dst, 0, box)
        ' Map DXGI Surface
        Dim surfaceData As New DXGI_MAPPED_RECT

        ' Mapping a staging resource for read waits for the GPU to finish writing it. The copy
        ' depends on the blt, so Process returns only after dst has been rendered. Only a
        ' successful map is unmapped, and a failed map is not reported.
        hr = m_DXGIStaging.Map(surfaceData, DXGI_MAP.DXGI_MAP_READ)
        If hr = 0 Then
            m_DXGIStaging.Unmap()
        End If
    End Sub
End Class
