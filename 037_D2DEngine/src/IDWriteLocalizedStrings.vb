' Declares DirectWrite's list of localized strings. FindLocaleName gives an index that is valid
' only when exists is True, and lengths are queried first so callers can size their StringBuilder
' buffers.
Imports System.Runtime.InteropServices
Imports System.Text

<ComImport(), Guid("08256209-099a-4b34-b86d-c22b110e7771"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteLocalizedStrings
    <PreserveSig()> Function GetCount() As UInt32
    <PreserveSig()> Function FindLocaleName(<[In](), MarshalAs(UnmanagedType.LPWStr)> _
                            localeName As String, ByRef index As UInt32, ByRef exists As Boolean) As Int32
    <PreserveSig()> Function GetLocaleNameLength(ByVal index As UInt32, ByRef length As UInt32) As Int32
    <PreserveSig()> Function GetLocaleName(ByVal index As UInt32, <MarshalAs(UnmanagedType.LPWStr)> localeName As StringBuilder, ByVal size As UInt32) As Int32
    ''' <summary>
    ''' length excludes the terminating null, so GetString needs a size of length plus one; a
    ''' five-character name needs a builder of capacity 6 and a size of 6, and the locale name calls
    ''' work the same way.
    ''' </summary>
    <PreserveSig()> Function GetStringLength(ByVal index As UInt32, ByRef length As UInt32) As Int32
    <PreserveSig()> Function GetString(ByVal index As UInt32, <MarshalAs(UnmanagedType.LPWStr)> stringBuffer As StringBuilder, ByVal size As UInt32) As Int32

End Interface
