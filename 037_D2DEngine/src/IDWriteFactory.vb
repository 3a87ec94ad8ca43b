' Declares the DirectWrite factory's COM slots, through which the engine gets the system font
' collection and builds text formats and text layouts. A format made by CreateTextFormat is an
' input to CreateTextLayout, so the two are called in that order. Every slot returns an HRESULT as
' Int32, and dispatch is by slot position, so the order here matches the native one.
Imports System.Runtime.InteropServices

<ComImport(), Guid("b859ee5a-d838-4b5b-a2e8-1adc7d93db48"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteFactory
    ''' <summary>
    ''' The collection comes back through ByRef and is walked via IDWriteFontCollection;
    ''' checkForUpdates requests a fresh check of the installed fonts.
    ''' </summary>
    <PreserveSig()> Function GetSystemFontCollection(ByRef fontCollection As IDWriteFontCollection, checkForUpdates As Boolean) As Int32 'IDWriteFontCollection
    <PreserveSig()> Function CreateCustomFontCollection() As Int32
    <PreserveSig()> Function RegisterFontCollectionLoader() As Int32 'IDWriteFontCollectionLoader
    <PreserveSig()> Function UnregisterFontCollectionLoader() As Int32 'IDWriteFontCollectionLoader
    <PreserveSig()> Function CreateFontFileReference() As Int32 'IDWriteFontFile
    <PreserveSig()> Function CreateCustomFontFileReference() As Int32 'IDWriteFontFile
    <PreserveSig()> Function CreateFontFace() As Int32 'IDWriteFontFace
    <PreserveSig()> Function CreateRenderingParams() As Int32 'IDWriteRenderingParams
    <PreserveSig()> Function CreateMonitorRenderingParams() As Int32 'IDWriteRenderingParams
    <PreserveSig()> Function CreateCustomRenderingParams() As Int32 'IDWriteRenderingParams
    <PreserveSig()> Function RegisterFontFileLoader() As Int32 'IDWriteFontFileLoader
    <PreserveSig()> Function UnregisterFontFileLoader() As Int32 'IDWriteFontFileLoader
    ''' <summary>
    ''' Both strings go out as null-terminated UTF-16. fontCollection is a raw pointer, so
    ''' IntPtr.Zero can be passed to use the system collection. The format returned through
    ''' textFormat is what CreateTextLayout takes next.
    ''' </summary>
    <PreserveSig()> Function CreateTextFormat(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal fontFamilyName As String,
                              ByVal fontCollection As IntPtr,
                              ByVal fontWeight As DWRITE_FONT_WEIGHT,
                              ByVal fontStyle As DWRITE_FONT_STYLE,
                              ByVal fontStretch As DWRITE_FONT_STRETCH,
                              ByVal fontSize As Single,
                              <[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal localeName As String,
                              ByRef textFormat As IDWriteTextFormat) As Int32 'IDWriteTextFormat
    <PreserveSig()> Function CreateTypography() As Int32 'IDWriteTypography
    <PreserveSig()> Function GetGdiInterop() As Int32 'IDWriteGdiInterop
    ''' <summary>
    ''' stringLength counts UTF-16 code units, so text.Length fits; for "Hello", pass 5. maxWidth
    ''' and maxHeight bound the box in which the text wraps and aligns.
    ''' </summary>
    <PreserveSig()> Function CreateTextLayout(<[In](), MarshalAs(UnmanagedType.LPWStr)> ByVal text As String,
                              ByVal stringLength As UInt32,
                              ByVal textFormat As IDWriteTextFormat,
                              ByVal maxWidth As Single,
                              ByVal maxHeight As Single,
                              ByRef textLayout As IDWriteTextLayout) As Int32 'IDWriteTextLayout
    <PreserveSig()> Function CreateGdiCompatibleTextLayout() As Int32 'IDWriteTextLayout
    <PreserveSig()> Function CreateEllipsisTrimmingSign() As Int32 'IDWriteInlineObject
    <PreserveSig()> Function CreateTextAnalyzer() As Int32 'IDWriteTextAnalyzer
    <PreserveSig()> Function CreateNumberSubstitution() As Int32 'IDWriteNumberSubstitution
    <PreserveSig()> Function CreateGlyphRunAnalysis() As Int32 'IDWriteGlyphRunAnalysis
End Interface
