' Declares a Direct2D effect as a COM interface whose methods map by declaration order onto native
' slots: property methods first, then input and output handling. Properties are set by index with
' SetValue, images are attached with SetInput, and GetOutput yields the image that a device
' context draws.
Imports System.Runtime.InteropServices
Imports System.Runtime.CompilerServices
Imports SlimDX.Direct2D

#Region "Functions"

<InterfaceType(ComInterfaceType.InterfaceIsIUnknown), _
Guid("28211a43-7d89-476f-8181-2d6159b220ad")> _
Public Interface ID2D1Effect

    <PreserveSig()> _
    Function GetPropertyCount() As UInt32

    ''' <summary>
    ''' name points to a buffer the caller allocates, sized by nameCount, so GetPropertyNameLength
    ''' is called first to size it.
    ''' </summary>
    <PreserveSig()> _
    Function GetPropertyName( _
                ByVal index As UInt32, _
                ByVal name As IntPtr, _
                ByVal nameCount As UInt32 _
                ) As Integer

    <PreserveSig()> _
    Function GetPropertyNameLength(ByVal index As UInt32) As UInt32

    ''' <summary>
    ''' The brackets are required because GetType is a Visual Basic keyword.
    ''' </summary>
    <PreserveSig()> _
    Function [GetType]() As Integer

    <PreserveSig()> _
    Function GetPropertyIndex() As Integer

    <PreserveSig()> _
    Function SetValueByName() As Integer

    ''' <summary>
    ''' data points at dataSize bytes, which are read as the given type; a Single property, for
    ''' example, takes 4 bytes.
    ''' </summary>
    <PreserveSig()> _
    Function SetValue( _
                ByVal index As UInt32, _
                ByVal type As D2D1_PROPERTY_TYPE, _
                ByVal data As IntPtr, _
                ByVal dataSize As UInt32 _
                ) As Integer

    <PreserveSig()> _
    Function GetValueByName() As Integer

    <PreserveSig()> _
    Function GetValue() As Integer

    <PreserveSig()> _
    Function GetValueSize() As Integer

    <PreserveSig()> _
    Function GetSubProperties() As Integer

    ''' <summary>
    ''' index must be below the count set through SetInputCount.
    ''' </summary>
    <PreserveSig()> _
    Sub SetInput( _
                ByVal index As UInt32, _
                ByVal input As ID2D1Image, _
                ByVal invalidate As Boolean _
                )

    <PreserveSig()> _
    Function SetInputCount(ByVal inputCount As UInt32) As Integer

    <PreserveSig()> _
    Sub GetInput( _
                ByVal index As UInt32, _
                ByRef input As ID2D1Bitmap1 _
                )

    <PreserveSig()> _
    Function GetInputCount() As UInt32

    <PreserveSig()> _
    Sub GetOutput(ByRef outputImage As ID2D1Image)
End Interface

#End Region
