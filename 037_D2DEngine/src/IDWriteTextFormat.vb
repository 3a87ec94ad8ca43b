' Declares the COM slots of a DirectWrite text format, which sets alignment, wrapping, reading
' direction and line spacing for text laid out with it. Setters come first and getters after,
' exactly in native slot order. Entries without parameters hold their place in that order, so
' every later slot lands on the right native method.
Imports System.Runtime.InteropServices

<ComImport(), Guid("9c906818-31d7-4fd3-a151-7c5e225db55a"),
InterfaceType(ComInterfaceType.InterfaceIsIUnknown)>
Public Interface IDWriteTextFormat
    ''' <summary>
    ''' Each setter returns an HRESULT as Int32, and the enum argument goes as its integer value.
    ''' </summary>
    <PreserveSig()> Function SetTextAlignment(ByVal textAlignment As DWRITE_TEXT_ALIGNMENT) As Int32
    <PreserveSig()> Function SetParagraphAlignment(ByVal paragraphAlignment As DWRITE_PARAGRAPH_ALIGNMENT) As Int32
    <PreserveSig()> Function SetWordWrapping(ByVal wordWrapping As DWRITE_WORD_WRAPPING) As Int32
    <PreserveSig()> Function SetReadingDirection(ByVal direction As DWRITE_READING_DIRECTION) As Int32
    <PreserveSig()> Function SetFlowDirection() As Int32
    <PreserveSig()> Function SetIncrementalTabStop() As Int32
    <PreserveSig()> Function SetTrimming() As Int32
    ''' <summary>
    ''' With the uniform method, lineSpacing is the distance between baselines and baseline is the
    ''' distance from the top of a line to its baseline, for example 20 and 16; the default method
    ''' ignores both values.
    ''' </summary>
    <PreserveSig()> Function SetLineSpacing(ByVal lineSpacingMethod As DWRITE_LINE_SPACING_METHOD, lineSpacing As Single, baseline As Single) As Int32

    ''' <summary>
    ''' These alignment, wrapping and direction getters hand back the stored enum value as the Int32
    ''' return rather than an HRESULT.
    ''' </summary>
    <PreserveSig()> Function GetTextAlignment() As Int32
    <PreserveSig()> Function GetParagraphAlignment() As Int32
    <PreserveSig()> Function GetWordWrapping() As Int32
    <PreserveSig()> Function GetReadingDirection() As Int32
    <PreserveSig()> Function GetFlowDirection() As Int32
    <PreserveSig()> Function GetIncrementalTabStop() As Int32
    <PreserveSig()> Function GetTrimming() As Int32
    <PreserveSig()> Function GetLineSpacing() As Int32
    <PreserveSig()> Function GetFontCollection() As Int32
    <PreserveSig()> Function GetFontFamilyNameLength() As UInt32
    <PreserveSig()> Function GetFontFamilyName() As Int32
    <PreserveSig()> Function GetFontWeight() As Int32
    <PreserveSig()> Function GetFontStyle() As Int32
    <PreserveSig()> Function GetFontStretch() As Int32
    <PreserveSig()> Function GetFontSize() As Int32
    <PreserveSig()> Function GetLocaleNameLength() As UInt32
    <PreserveSig()> Function GetLocaleName() As Int32
End Interface
