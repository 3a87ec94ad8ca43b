' Enumerates a DirectWrite font collection: read GetFontFamilyCount, then call GetFontFamily with
' each index from zero up to count minus one.
Imports System.Runtime.InteropServices

<ComImport(), Guid("a84cee02-3eea-4eee-a827-87c1a02a0fcc"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteFontCollection
    <PreserveSig()> Function GetFontFamilyCount() As UInt32
    <PreserveSig()> Function GetFontFamily(ByVal index As UInt32, ByRef fontFamily As IDWriteFontFamily) As Int32 'IDWriteFontFamily
End Interface
