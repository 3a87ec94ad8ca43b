' libfaac declarations (faac.h, faaccfg.h) FAACEncoder uses.
Imports System.Runtime.InteropServices

''' <summary>
''' Holds only shared P/Invoke declarations and a structure, so there is no instance state.
''' </summary>
Public Class libfaac
    Public Const DLL_PATH As String = "libfaac.dll"

    ''' <summary>
    ''' Mirrors the native configuration field for field; unsigned long is 32 bits on Windows.
    ''' </summary>
    <StructLayout(LayoutKind.Sequential)>
    Public Structure faacEncConfiguration
        ''' <summary>
        ''' The configuration calls pass this structure only as a raw IntPtr, so nothing checks its
        ''' layout, and one misplaced or resized field shifts every field after it.
        ''' </summary>
        Public version As Integer
        Public name As IntPtr
        Public copyright As IntPtr
        Public mpegVersion As UInteger
        Public aacObjectType As UInteger
        Public allowMidside As UInteger
        Public useLfe As UInteger
        Public useTns As UInteger
        Public bitRate As UInteger
        Public bandwidth As UInteger
        Public quantqual As UInteger
        Public outputformat As UInteger
        Public psymodellist As IntPtr
        Public psymodelidx As UInteger
        Public inputformat As UInteger
        Public shortctl As Integer
        ''' <summary>
        ''' SizeConst 64 lays the array out inline as 64 32-bit ints, which form the structure's
        ''' last 256 bytes.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=64)> Public channel_map As Integer()
    End Structure

    ''' <summary>
    ''' Returns the encoder handle and fills inputSamples and maxOutputBytes through ByRef; those
    ''' values size the buffers passed to faacEncEncode.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function faacEncOpen(sampleRate As Integer, numChannels As Integer, ByRef inputSamples As Integer, ByRef maxOutputBytes As Integer) As IntPtr
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function faacEncGetCurrentConfiguration(hEncoder As IntPtr) As IntPtr
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function faacEncSetConfiguration(hEncoder As IntPtr, config As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' Returns the number of bytes written into outputBuffer. bufferSize tells the library how much
    ''' room outputBuffer has.
    ''' </summary>
    <DllImport(DLL_PATH)>
    Public Shared Function faacEncEncode(hEncoder As IntPtr, inputBuffer As Byte(), samplesInput As Integer, <Out> outputBuffer As Byte(), bufferSize As Integer) As Integer
    End Function

    <DllImport(DLL_PATH)>
    Public Shared Function faacEncClose(hEncoder As IntPtr) As Integer
    End Function
End Class
