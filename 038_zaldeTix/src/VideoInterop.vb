' Windows COM declarations (d3d11.h video processor, strmif.h ICodecAPI) the part uses.
Imports System.Runtime.InteropServices

''' <summary>
''' Declares no methods, so a value of this type can be held, passed and released through IUnknown,
''' but no call can be made through it.
''' </summary>
<ComImport, Guid("1D7B0652-185F-41C6-85CE-0C5BE3D4AE6C"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11VideoProcessor
End Interface

''' <summary>
''' Like ID3D11VideoProcessor, this is only a typed handle with no callable members.
''' </summary>
<ComImport, Guid("31627037-53AB-4200-9061-05FAA9AB45F9"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11VideoProcessorEnumerator
End Interface

<ComImport, Guid("11EC5A5F-51DC-4945-AB34-6E8C21300EA5"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11VideoProcessorInputView
End Interface

<ComImport, Guid("A048285E-25A9-4527-BD93-D68B68C44254"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ID3D11VideoProcessorOutputView
End Interface

''' <summary>
''' Only SetValue is called; the slots before it hold their place.
''' </summary>
<ComImport, Guid("901DB4C7-31CE-41A2-85DC-8FA0BF41B8DA"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface ICodecAPI
    Sub IsSupported()
    Sub IsModifiable()
    Sub GetParameterRange()
    Sub GetParameterValues()
    Sub GetDefaultValue()
    Sub GetValue()
    ''' <summary>
    ''' PreserveSig hands back the HRESULT as the Integer instead of throwing. Api is marshaled as a
    ''' pointer to the GUID, and ByRef Object as a VARIANT pointer.
    ''' </summary>
    <PreserveSig> Function SetValue(<[In], MarshalAs(UnmanagedType.LPStruct)> Api As Guid, <[In]> ByRef Value As Object) As Integer
End Interface
