' Media Foundation interfaces the part calls, declared in native vtable order (mfobjects.h, mftransform.h, mfreadwrite.h).
Imports System.Runtime.InteropServices
Imports System.Security

Namespace MediaFoundation

''' <summary>
''' ComImport with InterfaceIsIUnknown makes the runtime call each member by its position after the
''' three IUnknown slots, so the declaration order is what binds a call, not the member name. The
''' Guid is the IID the runtime passes to QueryInterface when a COM object is cast to this
''' interface.
''' </summary>
<ComImport, Guid("2CD2D921-C447-44A7-A13C-4ADABFC247E3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFAttributes
    ' IMFAttributes slots in native order; the parameterless ones only hold their place.
    Sub GetItem()
    Sub GetItemType()
    Sub CompareItem()
    Sub Compare()
    ''' <summary>
    ''' PreserveSig hands back the raw HRESULT as an Integer instead of throwing, so a caller tests
    ''' it or passes it to Marshal.ThrowExceptionForHR. LPStruct passes the Guid by pointer. The
    ''' unsigned 32-bit value arrives in a signed Integer, so values above Integer.MaxValue read as
    ''' negative.
    ''' </summary>
    <PreserveSig> Function GetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Integer) As Integer
    ''' <summary>
    ''' Media Foundation packs pairs such as frame size, frame rate and pixel aspect ratio into one
    ''' 64-bit value, with the first number in the high 32 bits. For example, 1920x1080 is stored as
    ''' 1920 * 2^32 + 1080 = 8246337209400.
    ''' </summary>
    <PreserveSig> Function GetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Long) As Integer
    Sub GetDouble()
    <PreserveSig> Function GetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pguidValue As Guid) As Integer
    Sub GetStringLength()
    Sub GetString()
    Sub GetAllocatedString()
    ''' <summary>
    ''' Reports the blob's byte count, so a caller can size the array it then passes to GetBlob.
    ''' </summary>
    <PreserveSig> Function GetBlobSize(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pcbBlobSize As Integer) As Integer
    ''' <summary>
    ''' The Out array is filled in place, cbBufSize gives its usable length, and pcbBlobSize returns
    ''' how many bytes were written.
    ''' </summary>
    <PreserveSig> Function GetBlob(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out, MarshalAs(UnmanagedType.LPArray)> pBuf As Byte(), cbBufSize As Integer, <Out> ByRef pcbBlobSize As Integer) As Integer
    Sub GetAllocatedBlob()
    Sub GetUnknown()
    Sub SetItem()
    Sub DeleteItem()
    Sub DeleteAllItems()
    ''' <summary>
    ''' Integer carries the unsigned value bit for bit, so a value above Integer.MaxValue is passed
    ''' as its negative two's-complement equivalent.
    ''' </summary>
    <PreserveSig> Function SetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Integer) As Integer
    <PreserveSig> Function SetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Long) As Integer
    Sub SetDouble()
    ''' <summary>
    ''' Both key and value go by pointer through LPStruct, matching the REFGUID parameters on the
    ''' native side.
    ''' </summary>
    <PreserveSig> Function SetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> guidValue As Guid) As Integer
    Sub SetString()
    Sub SetBlob()
    Sub SetUnknown()
    Sub LockStore()
    Sub UnlockStore()
    Sub GetCount()
    Sub GetItemByIndex()
    Sub CopyAllItems()
End Interface

''' <summary>
''' Natively this interface extends IMFAttributes, but a .NET interface that inherits another does
''' not place the base members in its own vtable. That is why the 30 attribute slots are declared
''' again here, in the same order, before the media-type methods.
''' </summary>
<ComImport, Guid("44AE0FA8-EA31-4109-8D2E-4CAE4997C555"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFMediaType
    ' IMFAttributes slots in native order; the parameterless ones only hold their place.
    Sub GetItem()
    Sub GetItemType()
    Sub CompareItem()
    Sub Compare()
    <PreserveSig> Function GetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Integer) As Integer
    <PreserveSig> Function GetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Long) As Integer
    Sub GetDouble()
    <PreserveSig> Function GetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pguidValue As Guid) As Integer
    Sub GetStringLength()
    Sub GetString()
    Sub GetAllocatedString()
    <PreserveSig> Function GetBlobSize(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pcbBlobSize As Integer) As Integer
    <PreserveSig> Function GetBlob(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out, MarshalAs(UnmanagedType.LPArray)> pBuf As Byte(), cbBufSize As Integer, <Out> ByRef pcbBlobSize As Integer) As Integer
    Sub GetAllocatedBlob()
    Sub GetUnknown()
    Sub SetItem()
    Sub DeleteItem()
    Sub DeleteAllItems()
    <PreserveSig> Function SetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Integer) As Integer
    <PreserveSig> Function SetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Long) As Integer
    Sub SetDouble()
    <PreserveSig> Function SetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> guidValue As Guid) As Integer
    Sub SetString()
    Sub SetBlob()
    Sub SetUnknown()
    Sub LockStore()
    Sub UnlockStore()
    Sub GetCount()
    Sub GetItemByIndex()
    Sub CopyAllItems()
    ''' <summary>
    ''' This is the first media-type slot, right after the 30 attribute slots, and it returns the
    ''' GUID of the major type, such as video or audio.
    ''' </summary>
    <PreserveSig> Function GetMajorType(<Out> ByRef pguidMajorType As Guid) As Integer
    Sub IsCompressedFormat()
    Sub IsEqual()
    Sub GetRepresentation()
    Sub FreeRepresentation()
End Interface

''' <summary>
''' The attribute slots repeat, then the sample's own methods follow from GetSampleFlags. Native
''' slots after AddBuffer are left undeclared, which works because each call is made by its offset
''' from the start of the table.
''' </summary>
<ComImport, Guid("C40A00F2-B93A-4D80-AE8C-5A1C634F58E4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFSample
    ' IMFAttributes slots in native order; the parameterless ones only hold their place.
    Sub GetItem()
    Sub GetItemType()
    Sub CompareItem()
    Sub Compare()
    <PreserveSig> Function GetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Integer) As Integer
    <PreserveSig> Function GetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Long) As Integer
    Sub GetDouble()
    <PreserveSig> Function GetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pguidValue As Guid) As Integer
    Sub GetStringLength()
    Sub GetString()
    Sub GetAllocatedString()
    <PreserveSig> Function GetBlobSize(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pcbBlobSize As Integer) As Integer
    <PreserveSig> Function GetBlob(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out, MarshalAs(UnmanagedType.LPArray)> pBuf As Byte(), cbBufSize As Integer, <Out> ByRef pcbBlobSize As Integer) As Integer
    Sub GetAllocatedBlob()
    Sub GetUnknown()
    Sub SetItem()
    Sub DeleteItem()
    Sub DeleteAllItems()
    <PreserveSig> Function SetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Integer) As Integer
    <PreserveSig> Function SetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Long) As Integer
    Sub SetDouble()
    <PreserveSig> Function SetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> guidValue As Guid) As Integer
    Sub SetString()
    Sub SetBlob()
    Sub SetUnknown()
    Sub LockStore()
    Sub UnlockStore()
    Sub GetCount()
    Sub GetItemByIndex()
    Sub CopyAllItems()
    Sub GetSampleFlags()
    Sub SetSampleFlags()
    ''' <summary>
    ''' Sample times and durations are Long values in 100-nanosecond units, the unit MFEncoder uses
    ''' for its frame interval. For example, one frame at 30 fps lasts 10000000 / 30 = 333333.
    ''' </summary>
    <PreserveSig> Function GetSampleTime(<Out> ByRef phnsSampleTime As Long) As Integer
    <PreserveSig> Function SetSampleTime(hnsSampleTime As Long) As Integer
    <PreserveSig> Function GetSampleDuration(<Out> ByRef phnsSampleDuration As Long) As Integer
    <PreserveSig> Function SetSampleDuration(hnsSampleDuration As Long) As Integer
    Sub GetBufferCount()
    ''' <summary>
    ''' The returned buffer is a runtime callable wrapper over a COM reference that the caller
    ''' releases when done, as MFMediaEventHandler does with events.
    ''' </summary>
    <PreserveSig> Function GetBufferByIndex(dwIndex As Integer, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppBuffer As IMFMediaBuffer) As Integer
    Sub ConvertToContiguousBuffer()
    ''' <summary>
    ''' A sample can hold several buffers; AddBuffer appends one, and GetBufferByIndex counts from
    ''' 0.
    ''' </summary>
    <PreserveSig> Function AddBuffer(<[In], MarshalAs(UnmanagedType.Interface)> pBuffer As IMFMediaBuffer) As Integer
End Interface

''' <summary>
''' IMFMediaBuffer has no attribute base, so Lock sits in the first slot after IUnknown and no
''' placeholders are needed.
''' </summary>
<ComImport, Guid("045FA593-8799-42B8-BC8D-8968C6453507"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFMediaBuffer
    ''' <summary>
    ''' The pointer stays valid only until Unlock. pcbMaxLength is the allocated size and
    ''' pcbCurrentLength the bytes holding data, so a writer copies at most pcbMaxLength bytes and
    ''' then calls SetCurrentLength.
    ''' </summary>
    <PreserveSig> Function Lock(<Out> ByRef ppbBuffer As IntPtr, <Out> ByRef pcbMaxLength As Integer, <Out> ByRef pcbCurrentLength As Integer) As Integer
    <PreserveSig> Function Unlock() As Integer
    <PreserveSig> Function GetCurrentLength(<Out> ByRef pcbCurrentLength As Integer) As Integer
    ''' <summary>
    ''' The value must not exceed the max length reported by Lock; Media Foundation treats this many
    ''' bytes as the buffer's data.
    ''' </summary>
    <PreserveSig> Function SetCurrentLength(cbCurrentLength As Integer) As Integer
End Interface

<ComImport, Guid("70AE66F2-C809-4E4F-8915-BDCB406B7993"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFSourceReader
    ''' <summary>
    ''' pfSelected is marshalled as a 4-byte Win32 BOOL rather than a one-byte Boolean.
    ''' </summary>
    <PreserveSig> Function GetStreamSelection(dwStreamIndex As Integer, <Out, MarshalAs(UnmanagedType.Bool)> ByRef pfSelected As Boolean) As Integer
    Sub SetStreamSelection()
    Sub GetNativeMediaType()
    ''' <summary>
    ''' Returns the type the reader currently delivers for the stream, as a wrapper the caller
    ''' releases.
    ''' </summary>
    <PreserveSig> Function GetCurrentMediaType(dwStreamIndex As Integer, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppMediaType As IMFMediaType) As Integer
    Sub SetCurrentMediaType()
    Sub SetCurrentPosition()
    ''' <summary>
    ''' A successful HRESULT does not guarantee a sample: ppSample can come back Nothing, and
    ''' pdwStreamFlags then tells why, such as end of stream or a type change. pllTimestamp is in
    ''' 100-ns units.
    ''' </summary>
    <PreserveSig> Function ReadSample(dwStreamIndex As Integer, dwControlFlags As Integer, <Out> ByRef pdwActualStreamIndex As Integer, <Out> ByRef pdwStreamFlags As MFSourceReaderFlag, <Out> ByRef pllTimestamp As Long, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppSample As IMFSample) As Integer
    Sub Flush()
    Sub GetServiceForStream()
    ''' <summary>
    ''' PropVariant is a class passed In and Out, so the reader fills the caller's instance in
    ''' place.
    ''' </summary>
    <PreserveSig> Function GetPresentationAttribute(dwStreamIndex As Integer, <[In], MarshalAs(UnmanagedType.LPStruct)> guidAttribute As Guid, <[In], Out> pvarAttribute As PropVariant) As Integer
End Interface

''' <summary>
''' IMFTransform is declared up to ProcessOutput, its last native method.
''' </summary>
<ComImport, Guid("BF94C121-5B05-4E6F-8000-BA598961414D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFTransform
    Sub GetStreamLimits()
    Sub GetStreamCount()
    ''' <summary>
    ''' A transform with fixed streams may return E_NOTIMPL here; its stream IDs then simply count
    ''' up from 0.
    ''' </summary>
    <PreserveSig> Function GetStreamIDs(dwInputIDArraySize As Integer, <Out, MarshalAs(UnmanagedType.LPArray)> pdwInputIDs As Integer(), dwOutputIDArraySize As Integer, <Out, MarshalAs(UnmanagedType.LPArray)> pdwOutputIDs As Integer()) As Integer
    <PreserveSig> Function GetInputStreamInfo(dwInputStreamID As Integer, <Out> ByRef pStreamInfo As MFTInputStreamInfo) As Integer
    <PreserveSig> Function GetOutputStreamInfo(dwOutputStreamID As Integer, <Out> ByRef pStreamInfo As MFTOutputStreamInfo) As Integer
    <PreserveSig> Function GetAttributes(<Out, MarshalAs(UnmanagedType.Interface)> ByRef pAttributes As IMFAttributes) As Integer
    Sub GetInputStreamAttributes()
    Sub GetOutputStreamAttributes()
    Sub DeleteInputStream()
    Sub AddInputStreams()
    Sub GetInputAvailableType()
    ''' <summary>
    ''' dwTypeIndex counts up from 0 to enumerate the output types the transform offers, and a
    ''' failing HRESULT marks the end of the list.
    ''' </summary>
    <PreserveSig> Function GetOutputAvailableType(dwOutputStreamID As Integer, dwTypeIndex As Integer, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppType As IMFMediaType) As Integer
    <PreserveSig> Function SetInputType(dwInputStreamID As Integer, <[In], MarshalAs(UnmanagedType.Interface)> pType As IMFMediaType, dwFlags As MFTSetTypeFlags) As Integer
    ''' <summary>
    ''' MFEncoder's Initialize sets the output type before the input type, because the encoder
    ''' derives the inputs it accepts from its output.
    ''' </summary>
    <PreserveSig> Function SetOutputType(dwOutputStreamID As Integer, <[In], MarshalAs(UnmanagedType.Interface)> pType As IMFMediaType, dwFlags As MFTSetTypeFlags) As Integer
    Sub GetInputCurrentType()
    Sub GetOutputCurrentType()
    ''' <summary>
    ''' The returned flags tell whether ProcessInput would accept data now.
    ''' </summary>
    <PreserveSig> Function GetInputStatus(dwInputStreamID As Integer, <Out> ByRef pdwFlags As MFTInputStatusFlags) As Integer
    <PreserveSig> Function GetOutputStatus(<Out> ByRef pdwFlags As MFTOutputStatusFlags) As Integer
    Sub SetOutputBounds()
    Sub ProcessEvent()
    ''' <summary>
    ''' ulParam is pointer-sized, so one declaration serves messages that carry a value and those
    ''' that take IntPtr.Zero.
    ''' </summary>
    <PreserveSig> Function ProcessMessage(eMessage As MFTMessageType, ulParam As IntPtr) As Integer
    <PreserveSig> Function ProcessInput(dwInputStreamID As Integer, <[In], MarshalAs(UnmanagedType.Interface)> pSample As IMFSample, dwFlags As Integer) As Integer
    ''' <summary>
    ''' SizeParamIndex 1 makes cOutputBufferCount the array length, and In/Out marshalling returns
    ''' samples the transform fills. MF_E_TRANSFORM_NEED_MORE_INPUT and
    ''' MF_E_TRANSFORM_STREAM_CHANGE, from CodecConstants, are the results the codec code tests for
    ''' here.
    ''' </summary>
    <PreserveSig> Function ProcessOutput(dwFlags As MFTProcessOutputFlags, cOutputBufferCount As Integer, <[In], Out, MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=1)> pOutputSamples As MFTOutputDataBuffer(), <Out> ByRef pdwStatus As ProcessOutputStatus) As Integer
End Interface

''' <summary>
''' MFMediaEventHandler reaches this interface by casting the transform, which makes the runtime
''' call QueryInterface with this Guid. GetEvent only holds its slot, because events are fetched
''' asynchronously.
''' </summary>
<ComImport, Guid("2CD0BD52-BCD5-4B89-B62C-EADC0C031E7D"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFMediaEventGenerator
    Sub GetEvent()
    ''' <summary>
    ''' Each call yields one Invoke on pCallback. o is an optional state object, which
    ''' MFMediaEventHandler passes as Nothing; that handler calls again from Invoke to keep
    ''' receiving events.
    ''' </summary>
    <PreserveSig> Function BeginGetEvent(<[In], MarshalAs(UnmanagedType.Interface)> pCallback As IMFAsyncCallback, <[In], MarshalAs(UnmanagedType.IUnknown)> o As Object) As Integer
    ''' <summary>
    ''' Call this with the result that Invoke received; a zero HRESULT means ppEvent holds an event
    ''' the caller releases, as MFMediaEventHandler does right after reading its type.
    ''' </summary>
    <PreserveSig> Function EndGetEvent(<[In], MarshalAs(UnmanagedType.Interface)> pResult As IMFAsyncResult, <Out, MarshalAs(UnmanagedType.Interface)> ByRef ppEvent As IMFMediaEvent) As Integer
End Interface

''' <summary>
''' The 30 attribute slots come first here too, so the event's own GetType lands in the slot after
''' CopyAllItems.
''' </summary>
<ComImport, Guid("DF598932-F10C-4E39-BBA2-C308F101DAA3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFMediaEvent
    ' IMFAttributes slots in native order; the parameterless ones only hold their place.
    Sub GetItem()
    Sub GetItemType()
    Sub CompareItem()
    Sub Compare()
    <PreserveSig> Function GetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Integer) As Integer
    <PreserveSig> Function GetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef punValue As Long) As Integer
    Sub GetDouble()
    <PreserveSig> Function GetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pguidValue As Guid) As Integer
    Sub GetStringLength()
    Sub GetString()
    Sub GetAllocatedString()
    <PreserveSig> Function GetBlobSize(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out> ByRef pcbBlobSize As Integer) As Integer
    <PreserveSig> Function GetBlob(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <Out, MarshalAs(UnmanagedType.LPArray)> pBuf As Byte(), cbBufSize As Integer, <Out> ByRef pcbBlobSize As Integer) As Integer
    Sub GetAllocatedBlob()
    Sub GetUnknown()
    Sub SetItem()
    Sub DeleteItem()
    Sub DeleteAllItems()
    <PreserveSig> Function SetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Integer) As Integer
    <PreserveSig> Function SetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Long) As Integer
    Sub SetDouble()
    <PreserveSig> Function SetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> guidValue As Guid) As Integer
    Sub SetString()
    Sub SetBlob()
    Sub SetUnknown()
    Sub LockStore()
    Sub UnlockStore()
    Sub GetCount()
    Sub GetItemByIndex()
    Sub CopyAllItems()
    ''' <summary>
    ''' Brackets are needed because GetType is a Visual Basic keyword. A call with the ByRef
    ''' argument, as in MFMediaEventHandler, reaches this COM method rather than Object.GetType.
    ''' </summary>
    <PreserveSig> Function [GetType](<Out> ByRef pmet As MediaEventType) As Integer
End Interface

End Namespace
