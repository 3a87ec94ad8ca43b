' Declares the COM IMediaObject interface of DirectX Media Objects for interop, under its fixed
' IID, so that MJPEGDMO can implement it and callers can drive it. Every method has PreserveSig
' and returns the raw HRESULT as an Integer, so failures come back as return codes instead of
' exceptions. Media types travel as AMMediaType instances: the Get methods fill an instance the
' caller supplies, and the Set methods receive a pointer marshaled from one. The methods must stay
' in the order of the native vtable, because COM calls them by slot.
Imports System.Runtime.InteropServices
Imports DirectShowLib
Imports DirectShowLib.DMO

<ComImport(), Guid("D8AD0F58-5494-4102-97C5-EC798E59BCF4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)> _
Public Interface IMediaObject
    ''' <summary>
    ''' Stream indexes passed to the other methods are zero-based within these two counts.
    ''' </summary>
    <PreserveSig()> Function GetStreamCount(<Out()> ByRef pcInputStreams As Integer, <Out()> ByRef pcOutputStreams As Integer) As Integer

    <PreserveSig()> Function GetInputStreamInfo(ByVal dwInputStreamIndex As Integer, <Out()> ByRef pdwFlags As DMOInputStreamInfo) As Integer

    <PreserveSig()> Function GetOutputStreamInfo(ByVal dwOutputStreamIndex As Integer, <Out()> ByRef pdwFlags As DMOOutputStreamInfo) As Integer

    ' This function returns AM_MEDIA_TYPEs
    <PreserveSig()> Function GetInputType(ByVal dwInputStreamIndex As Integer, ByVal dwTypeIndex As Integer, <Out()> ByVal pmt As AMMediaType) As Integer

    ' This function returns AM_MEDIA_TYPEs
    <PreserveSig()> Function GetOutputType(ByVal dwOutputStreamIndex As Integer, ByVal dwTypeIndex As Integer, <Out()> ByVal pmt As AMMediaType) As Integer

    ' This function takes an AM_MEDIA_TYPE
    <PreserveSig()> Function SetInputType(ByVal dwInputStreamIndex As Integer, <[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal pmt As AMMediaType, dwFlags As DMOSetType) As Integer

    ' This function takes an AM_MEDIA_TYPE
    <PreserveSig()> Function SetOutputType(ByVal dwOutputStreamIndex As Integer, <[In](), MarshalAs(UnmanagedType.LPStruct)> ByVal pmt As AMMediaType, dwFlags As DMOSetType) As Integer

    ' This function returns AM_MEDIA_TYPEs
    <PreserveSig()> Function GetInputCurrentType(ByVal dwInputStreamIndex As Integer, <Out()> ByVal pmt As AMMediaType) As Integer

    ' This function returns AM_MEDIA_TYPEs
    <PreserveSig()> Function GetOutputCurrentType(ByVal dwOutputStreamIndex As Integer, <Out()> ByVal pmt As AMMediaType) As Integer

    ''' <summary>
    ''' All three values are in bytes: the buffer size, the lookahead the object may keep, and the
    ''' required alignment.
    ''' </summary>
    <PreserveSig()> Function GetInputSizeInfo(ByVal dwInputStreamIndex As Integer, <Out()> ByRef pcbSize As Integer, <Out()> ByRef pcbMaxLookahead As Integer, <Out()> ByRef pcbAlignment As Integer) As Integer

    <PreserveSig()> Function GetOutputSizeInfo(ByVal dwOutputStreamIndex As Integer, <Out()> ByRef pcbSize As Integer, <Out()> ByRef pcbAlignment As Integer) As Integer

    <PreserveSig()> Function GetInputMaxLatency(ByVal dwInputStreamIndex As Integer, <Out()> ByRef prtMaxLatency As Long) As Integer

    <PreserveSig()> Function SetInputMaxLatency(ByVal dwInputStreamIndex As Integer, ByVal rtMaxLatency As Long) As Integer

    <PreserveSig()> Function Flush() As Integer

    <PreserveSig()> Function Discontinuity(ByVal dwInputStreamIndex As Integer) As Integer

    <PreserveSig()> Function AllocateStreamingResources() As Integer

    <PreserveSig()> Function FreeStreamingResources() As Integer

    <PreserveSig()> Function GetInputStatus(ByVal dwInputStreamIndex As Integer, <Out()> ByRef dwFlags As DMOInputStatusFlags) As Integer

    ''' <summary>
    ''' pBuffer is handed over as an IMediaBuffer COM object, and dwFlags tells which of rtTimestamp
    ''' and rtTimelength are valid.
    ''' </summary>
    <PreserveSig()> Function ProcessInput(ByVal dwInputStreamIndex As Integer, ByVal pBuffer As IMediaBuffer, ByVal dwFlags As DMOInputDataBuffer, ByVal rtTimestamp As Long, _
                                          ByVal rtTimelength As Long) As Integer

    ''' <summary>
    ''' SizeParamIndex 1 ties the array length to cOutputBufferCount. In/Out copies the status,
    ''' timestamp and length fields the object writes back into the caller's array; pdwStatus is a
    ''' separate status for the whole call.
    ''' </summary>
    <PreserveSig()> Function ProcessOutput(ByVal dwFlags As DMOProcessOutput, ByVal cOutputBufferCount As Integer, <[In](), Out(), MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> pOutputBuffers As DMOOutputDataBuffer(), <Out()> ByRef pdwStatus As Integer) As Integer

    ''' <summary>
    ''' The Boolean is marshaled as a 4-byte Win32 BOOL.
    ''' </summary>
    <PreserveSig()> Function Lock(<MarshalAs(UnmanagedType.Bool)> ByVal bLock As Boolean) As Integer
End Interface
