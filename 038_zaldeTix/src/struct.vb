''' <summary>
''' Managed mirrors of Direct3D 11 and DXGI structures passed to native calls. Structures are laid
''' out sequentially by default, so field order and sizes must match the native definitions.
''' </summary>
Public Structure D3D11_BOX
    Dim left As UInteger
    Dim top As UInteger
    Dim front As UInteger
    Dim right As UInteger
    Dim bottom As UInteger
    Dim back As UInteger
End Structure

''' <summary>
''' RowPitch is the byte distance between rows and may exceed the visible row width, so copies
''' should step row by row using it.
''' </summary>
Public Structure D3D11_MAPPED_SUBRESOURCE
    Dim pData As IntPtr
    Dim RowPitch As UInteger
    Dim DepthPitch As UInteger
End Structure

''' <summary>
''' Pitch comes before pBits here, in the opposite order to the D3D11 mapping structure.
''' </summary>
Public Structure DXGI_MAPPED_RECT
    Dim Pitch As Integer
    Dim pBits As IntPtr
End Structure

Public Structure DXGI_SAMPLE_DESC
    Dim Count As Integer
    Dim Quality As Integer
End Structure

''' <summary>
''' Frame rates are rationals; input and output sizes may differ when the processor scales.
''' </summary>
Public Structure D3D11_VIDEO_PROCESSOR_CONTENT_DESC
    Dim InputFrameFormat As D3D11_VIDEO_FRAME_FORMAT
    Dim InputFrameRate As DXGI_RATIONAL
    Dim InputWidth As UInteger
    Dim InputHeight As UInteger
    Dim OutputFrameRate As DXGI_RATIONAL
    Dim OutputWidth As UInteger
    Dim OutputHeight As UInteger
    Dim Usage As D3D11_VIDEO_USAGE
End Structure

Public Structure D3D11_VIDEO_PROCESSOR_STREAM
    ''' <summary>
    ''' Enable is a Win32 BOOL held as a 4-byte Integer; nonzero means the stream is processed.
    ''' </summary>
    Dim Enable As Integer
    Dim OutputIndex As UInteger
    Dim InputFrameOrField As UInteger
    Dim PastFrames As UInteger
    Dim FutureFrames As UInteger
    Dim ppPastSurfaces As ID3D11VideoProcessorInputView()
    Dim pInputSurface As ID3D11VideoProcessorInputView
    Dim ppFutureSurfaces As ID3D11VideoProcessorInputView()
    Dim ppPastSurfacesRight As ID3D11VideoProcessorInputView()
    Dim pInputSurfaceRight As ID3D11VideoProcessorInputView
    Dim ppFutureSurfacesRight As ID3D11VideoProcessorInputView()
End Structure

''' <summary>
''' A single-level, non-multisampled texture uses MipLevels 1, ArraySize 1, SampleDesc Count 1 and
''' Quality 0.
''' </summary>
Public Structure D3D11_TEXTURE2D_DESC
    Dim Width As UInteger
    Dim Height As UInteger
    Dim MipLevels As UInteger
    Dim ArraySize As UInteger
    Dim Format As DXGI_FORMAT
    Dim SampleDesc As DXGI_SAMPLE_DESC
    Dim Usage As D3D11_USAGE
    Dim BindFlags As D3D11_BIND_FLAG
    Dim CPUAccessFlags As D3D11_CPU_ACCESS_FLAG
    Dim MiscFlags As UInteger
End Structure

Public Structure D3D11_VIDEO_PROCESSOR_INPUT_VIEW_DESC
    ''' <summary>
    ''' A FourCC of zero means the view uses the texture's own format.
    ''' </summary>
    Dim FourCC As UInteger
    Dim ViewDimension As D3D11_VPIV_DIMENSION
    Dim Texture2D As D3D11_TEX2D_VPIV
End Structure

Public Structure D3D11_TEX2D_VPIV
    Dim MipSlice As UInteger
    Dim ArraySlice As UInteger
End Structure

Public Structure D3D11_VIDEO_PROCESSOR_OUTPUT_VIEW_DESC
    Dim ViewDimension As D3D11_VPOV_DIMENSION
    Dim Texture2D As D3D11_TEX2D_VPOV
End Structure

Public Structure D3D11_TEX2D_VPOV
    Dim MipSlice As UInteger
    Dim FirstArraySlice As UInteger
    Dim ArraySize As UInteger
End Structure
