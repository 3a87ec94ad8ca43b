' Declares the entry points of a native video codec library, all called with the Cdecl convention.
' CodecCreate returns an opaque handle that every other call takes as h, and CodecDestroy releases
' it. Encode calls cover UYVY, YUY2, RGBA, NV12 and YV12 input, and decode calls produce UYVY
' output, in full or preview form. Further calls reset the stream, save to a buffer or load from
' one. Most calls come in two overloads: one takes managed arrays and one takes raw pointers.
Imports System
Imports System.Runtime.InteropServices
Imports Microsoft.Win32.SafeHandles
Imports System.Security

Namespace calneRelVideoCodec
''' <summary>
''' Friend, so these raw entry points are reachable only from inside this assembly.
''' </summary>
Friend Class CodecUnmanaged
    Public Const FOURCC As String = "VMX1" ' Codec Ident
    ''' <summary>
    ''' DllImport resolves this bare name through the standard DLL search path when a declared
    ''' function is first called, so a missing or mismatched library surfaces there as
    ''' DllNotFoundException or BadImageFormatException.
    ''' </summary>
    Public Const DLL As String = "calneRelVideoCodec_x64.dll" ' Library Name
    ''' <summary>
    ''' The Boolean mt is marshalled by the default rule, as a 4-byte Win32 BOOL; the result is a
    ''' plain IntPtr, not a SafeHandle, so nothing releases it unless CodecDestroy is called.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecCreate(w As Integer, h As Integer, q As Integer, fmt As Integer, mt As Boolean) As IntPtr
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Sub CodecDestroy(ByVal h As IntPtr)
    End Sub

    ''' <summary>
    ''' The Byte() overloads let the marshaller pin the managed array for the duration of the call;
    ''' srcStride is the byte distance between rows.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeUYVY(h As IntPtr, src() As Byte, srcStride As Integer) As Integer
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeYUY2(h As IntPtr, src() As Byte, srcStride As Integer) As Integer
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeRGBA(h As IntPtr, src() As Byte, srcStride As Integer) As Integer
    End Function

    ''' <summary>
    ''' The IntPtr overloads take unmanaged or already pinned memory, which the caller must keep
    ''' valid and large enough for the frame until the call returns.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeYUY2(h As IntPtr, src As IntPtr, srcStride As Integer) As Integer
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeRGBA(h As IntPtr, src As IntPtr, srcStride As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeUYVY(h As IntPtr, src As IntPtr, srcStride As Integer) As Integer
    End Function

    ''' <summary>
    ''' NV12 passes the luma plane and the interleaved chroma plane separately, each with its own
    ''' stride.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeNV12(h As IntPtr, pY As IntPtr, yStride As Integer, pCBCR As IntPtr, cbcrStride As Integer) As Integer
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeNV12(h As IntPtr, y() As Byte, yStride As Integer, cbcr() As Byte, cbcrStride As Integer) As Integer
    End Function

    ''' <summary>
    ''' YV12 passes three separate planes in Y, Cb, Cr parameter order, each with its own stride.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeYV12(h As IntPtr, pY As IntPtr, yStride As Integer, pCB As IntPtr, cbStride As Integer, pCR As IntPtr, crStride As Integer) As Integer
    End Function
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecEncodeYV12(h As IntPtr, y() As Byte, yStride As Integer, cb() As Byte, cbStride As Integer, cr() As Byte, crStride As Integer) As Integer
    End Function


    ''' <summary>
    ''' Decodes into a caller-supplied UYVY buffer whose row spacing is dstStride.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecDecodeUYVY(h As IntPtr, dst() As Byte, dstStride As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecDecodeUYVY(h As IntPtr, dst As IntPtr, dstStride As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecDecodePreviewUYVY(h As IntPtr, dst() As Byte, dstStride As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecDecodePreviewUYVY(h As IntPtr, dst As IntPtr, dstStride As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Sub CodecResetStream(h As IntPtr)
    End Sub

    ''' <summary>
    ''' Neither overload passes a buffer length, so the destination must already be large enough for
    ''' whatever the native side writes.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecSaveTo(h As IntPtr, dst As IntPtr) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecSaveTo(h As IntPtr, dst() As Byte) As Integer
    End Function

    ''' <summary>
    ''' Unlike CodecSaveTo, loading takes an explicit byte count and exists only as a pointer
    ''' overload.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecLoadFrom(h As IntPtr, src As IntPtr, srcLength As Integer) As Integer
    End Function


    ''' <summary>
    ''' Takes two Short arrays, both pinned by the marshaller for the call.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)> _
    Public Shared Function CodecTest(h As IntPtr, src() As Short, dst() As Short) As Integer
    End Function
End Class
End Namespace
