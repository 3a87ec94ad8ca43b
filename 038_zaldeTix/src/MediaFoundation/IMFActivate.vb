' Declares the Media Foundation activation-object interface for COM interop. Its vtable begins
' with the inherited attribute-store methods, declared here in native order, followed by
' ActivateObject, ShutdownObject and DetachObject. Parameterless functions only reserve slots so
' later methods keep their offsets. Values are read and written under GUID keys, each passed by
' pointer through LPStruct marshaling, and every call returns an HRESULT integer instead of
' throwing.
Imports System.Runtime.InteropServices
Imports System.Security
Imports System.Text


Namespace MediaFoundation

<ComImport, Guid("7FEE9E9A-4A89-47A6-899C-B6A53A70FB67"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown), SuppressUnmanagedCodeSecurity>
Public Interface IMFActivate

#Region "IMFAttributes methods"

    ''' <summary>
    ''' Stub that only reserves this slot so GetItemType and the later methods land at the right
    ''' offsets.
    ''' </summary>
    <PreserveSig>
    Function GetItem() As Integer


    <PreserveSig>
    Function GetItemType(
    <[In]> <MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref pType As MFAttributeType) As Integer
    <PreserveSig>
    Function CompareItem() As Integer

    ''' <summary>
    ''' pbResult is marshaled as a four-byte BOOL and reports whether the two stores match under
    ''' MatchType.
    ''' </summary>
    <PreserveSig>
    Function Compare(
    <MarshalAs(UnmanagedType.Interface)> ByVal pTheirs As IMFAttributes,
    ByVal MatchType As MFAttributesMatchType,
    <Out, MarshalAs(UnmanagedType.Bool)> ByRef pbResult As Boolean) As Integer

    ''' <summary>
    ''' UINT32 and UINT64 values are read into signed Integer and Long, so values above the signed
    ''' maximum come back negative; for example 4294967295 reads as -1.
    ''' </summary>
    <PreserveSig>
    Function GetUINT32(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref punValue As Integer) As Integer
    <PreserveSig>
    Function GetUINT64(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref punValue As Long) As Integer
    <PreserveSig>
    Function GetDouble(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref pfValue As Double) As Integer
    <PreserveSig>
    Function GetGUID(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref pguidValue As Guid) As Integer
    ''' <summary>
    ''' The length excludes the terminating null, so a GetString buffer needs at least that length
    ''' plus one: a 5-character string needs cchBufSize 6.
    ''' </summary>
    <PreserveSig>
    Function GetStringLength(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref pcchLength As Integer) As Integer
    <PreserveSig>
    Function GetString(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out, MarshalAs(UnmanagedType.LPWStr)> ByVal pwszValue As System.Text.StringBuilder,
    ByVal cchBufSize As Integer,
    <Out> Byref pcchLength As Integer) As Integer
    ''' <summary>
    ''' The marshaler converts the returned native string into a String and frees the native copy,
    ''' so no manual free is needed.
    ''' </summary>
    <PreserveSig>
    Function GetAllocatedString(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out, MarshalAs(UnmanagedType.LPWStr)> Byref ppwszValue As String,
    <Out> Byref pcchLength As Integer) As Integer
    <PreserveSig>
    Function GetBlobSize(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref pcbBlobSize As Integer) As Integer
    <PreserveSig>
    Function GetBlob(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out, MarshalAs(UnmanagedType.LPArray)> ByVal pBuf As Byte(),
    ByVal cbBufSize As Integer,
    <Out> Byref pcbBlobSize As Integer) As Integer
    ''' <summary>
    ''' ip receives native memory holding the blob, with its byte count in pcbSize; the caller must
    ''' free it with Marshal.FreeCoTaskMem.
    ''' </summary>
    <PreserveSig>
    Function GetAllocatedBlob(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <Out> Byref ip As IntPtr,
    <Out> Byref pcbSize As Integer) As Integer
    ''' <summary>
    ''' The stored object is returned as the interface named by riid, wrapped as an IUnknown object.
    ''' </summary>
    <PreserveSig>
    Function GetUnknown(
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal guidKey As Guid,
    <[In], MarshalAs(UnmanagedType.LPStruct)> ByVal riid As Guid,
    <Out, MarshalAs(UnmanagedType.IUnknown)> Byref ppv As Object) As Integer

    <PreserveSig>
    Function SetItem() As Integer

    <PreserveSig>
    Function DeleteItem(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid) As Integer
    <PreserveSig>
    Function DeleteAllItems() As Integer
    ''' <summary>
    ''' The same signedness rule applies to setters: unsigned values are passed by bit pattern, so
    ''' 4294967295 goes in as -1.
    ''' </summary>
    <PreserveSig>
    Function SetUINT32(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Integer) As Integer
    <PreserveSig>
    Function SetUINT64(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, unValue As Long) As Integer
    <PreserveSig>
    Function SetDouble(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, fValue As Double) As Integer
    <PreserveSig>
    Function SetGUID(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPStruct)> guidValue As Guid) As Integer
    <PreserveSig>
    Function SetString(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPWStr)> wszValue As String) As Integer
    ''' <summary>
    ''' SizeParamIndex 2 points at cbBufSize, so the marshaler copies that many bytes from pBuf.
    ''' </summary>
    <PreserveSig>
    Function SetBlob(<[In], MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.LPArray, SizeParamIndex:=2)> pBuf As Byte(), cbBufSize As Integer) As Integer
    <PreserveSig>
    Function SetUnknown(<MarshalAs(UnmanagedType.LPStruct)> guidKey As Guid, <[In], MarshalAs(UnmanagedType.IUnknown)> pUnknown As Object) As Integer
    ''' <summary>
    ''' LockStore and UnlockStore must be called in pairs around multi-step access to the store.
    ''' </summary>
    <PreserveSig>
    Function LockStore() As Integer
    <PreserveSig>
    Function UnlockStore() As Integer
    <PreserveSig>
    Function [GetCount](<Out> ByRef pcItems As Integer) As Integer
    <PreserveSig>
    Function [GetItemByIndex]() As Integer

    <PreserveSig>
    Function [CopyAllItems](
    <[In], MarshalAs(UnmanagedType.Interface)> pDest As IMFAttributes) As Integer

#End Region

    '/// <summary>
    '/// Creates the object associated with this activator. For example in
    '/// the case of a source activator, this function creates the media source.
    '/// </summary>
    '/// <param name="riid">Reference IID of the object to be created.</param>
    '/// <param name="ppv">Receives a pointer to the activated object.</param>
    <PreserveSig>
    Function ActivateObject(
        <[In], MarshalAs(UnmanagedType.LPStruct)> riid As Guid,
        <Out, MarshalAs(UnmanagedType.Interface)> Byref ppv As Object) As Integer

    '/// <summary>
    '/// Shuts down the created object. For example in
    '/// the case of a source activator, this function generally invokes the 
    '/// IMFMediaSource.shutdown method.
    '/// </summary>
    <PreserveSig>
    Function ShutdownObject() As Integer

    ''' <summary>
    ''' DetachObject drops the activator's hold on the created object without shutting that object
    ''' down.
    ''' </summary>
    <PreserveSig>
    Function DetachObject() As Integer


End Interface
End Namespace
