' Declares a DirectWrite font family's COM slots: the collection it belongs to, its fonts by any
' index below GetFontCount, and its localized family names, which are read through
' IDWriteLocalizedStrings.
Imports System.Runtime.InteropServices

<ComImport(), Guid("da20d8ef-812a-4c43-9802-62ec4abd7add"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteFontFamily
    <PreserveSig()> Function GetFontCollection(ByRef fontCollection As IDWriteFontCollection) As Int32
    <PreserveSig()> Function GetFontCount() As UInt32
    <PreserveSig()> Function GetFont(ByVal index As UInt32, ByRef font As IDWriteFont) As Int32
    <PreserveSig()> Function GetFamilyNames(ByRef names As IDWriteLocalizedStrings) As Int32 '  IDWriteLocalizedStrings

End Interface
