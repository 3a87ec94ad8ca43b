' Declares COM slots of a DirectWrite font, obtained from IDWriteFontFamily.GetFont, that give its
' family, weight, stretch, style, symbol flag and localized face names.
Imports System.Runtime.InteropServices

<ComImport(), Guid("acd16696-8c14-4f5d-877e-fe3fc1d32737"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteFont
    <PreserveSig()> Function GetFontFamily(ByRef fontFamily As IDWriteFontFamily) As Int32 'IDWriteFontFamily 
    ''' <summary>
    ''' The enum value is the return itself, not an HRESULT.
    ''' </summary>
    <PreserveSig()> Function GetWeight() As DWRITE_FONT_WEIGHT
    <PreserveSig()> Function GetStretch() As DWRITE_FONT_STRETCH
    <PreserveSig()> Function GetStyle() As DWRITE_FONT_STYLE
    <PreserveSig()> Function IsSymbolFont() As Boolean
    <PreserveSig()> Function GetFaceNames(ByRef names As IDWriteLocalizedStrings) As Int32 'IDWriteLocalizedStrings
End Interface
