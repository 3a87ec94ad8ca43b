' Declares the entry points of a native VP8 library for encoding, decoding and UYVY/I420 pixel
' conversion, all bound with the cdecl convention. Encoders and decoders are opaque IntPtr
' handles. CreateEncoder or CreateDecoder writes the handle, every later call takes it, and the
' matching Destroy call ends it. An encoder is driven by Encode, then GetNextFrame collects its
' packets, while Decode fills a vpx_image that describes the decoded planes. Both structures are
' marshaled field by field in declaration order, so their layout must match the native definitions
' exactly.
Imports System.Runtime.InteropServices

Public Class VP8Unmanaged

    ''' <summary>
    ''' The path is relative, so the loader looks for the library in an x64 subfolder, and every
    ''' declaration below binds to this one file.
    ''' </summary>
    Private Const DLL As String = "x64\vp8native.dll"

    ''' <summary>
    ''' No pixel buffer is a parameter here: only the handle, the pts and duration values, and a
    ''' key-frame flag passed as an Integer.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Encode(ByVal instance As IntPtr, ByVal pts As Int64, ByVal duration As Int64, ByVal sendKeyFrame As Integer) As Integer
    End Function

    ''' <summary>
    ''' All four outputs are ByRef, and buffer comes back as a native pointer with len bytes, so
    ''' copying the packet into managed memory is left to the caller, for example with Marshal.Copy.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function GetNextFrame(ByVal instance As IntPtr, ByRef buffer As IntPtr, ByRef len As Integer, ByRef pts As Int64, ByRef duration As Int64) As Integer
    End Function


    ''' <summary>
    ''' Passed by value to CreateEncoder and UpdateEncoder, with its fields laid out sequentially,
    ''' so reordering or retyping any of them changes what the native side reads.
    ''' </summary>
    Public Structure EncoderConfig
        Public Width As UInteger
        Public Height As UInteger
        Public Bitrate As UInteger
        Public MaxQuantizer As UInteger
        Public Speed As Integer
        Public IntraBitratePercent As UInteger

    End Structure

    ''' <summary>
    ''' instance is ByRef so the native side can write the new handle into it; keep that handle for
    ''' every later call and for DestroyEncoder.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CreateEncoder(ByRef instance As IntPtr, cfg As EncoderConfig) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function UpdateEncoder(ByVal instance As IntPtr, cfg As EncoderConfig) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DestroyEncoder(ByVal instance As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' The four plane pointers and four strides are separate fields instead of arrays, so the
    ''' sequential layout lines up as four consecutive pointers followed by four consecutive Int32
    ''' values.
    ''' </summary>
    Public Structure vpx_image

        Public fmt As Int32
        Public cs As Int32
        Public range As Int32
        Public w As UInt32
        Public h As UInt32
        Public bit_depth As UInt32
        Public d_w As UInt32
        Public d_h As UInt32
        Public r_w As UInt32
        Public r_h As UInt32
        Public x_chroma_shift As UInt32
        Public y_chroma_shift As UInt32
        Public planes1 As IntPtr
        Public planes2 As IntPtr
        Public planes3 As IntPtr
        Public planes4 As IntPtr
        Public stride1 As Int32
        Public stride2 As Int32
        Public stride3 As Int32
        Public stride4 As Int32
        Public bps As Int32
        Public user_priv As IntPtr
        Public img_data As IntPtr
        Public img_data_owner As Int32
        Public self_allocd As Int32
        Public fb_priv As IntPtr
    End Structure

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Sub GetImage(instance As IntPtr, ByRef image As vpx_image)
    End Sub

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function CreateDecoder(ByRef instance As IntPtr) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function DestroyDecoder(ByVal instance As IntPtr) As Integer
    End Function

    ''' <summary>
    ''' len is passed separately from the array, so it can describe a prefix of a larger reused
    ''' buffer; image is overwritten through ByRef on return.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function Decode(ByVal instance As IntPtr, ByVal data() As Byte, ByVal len As UInt32, ByRef image As vpx_image) As Integer
    End Function

    ''' <summary>
    ''' Result codes of Decode, with the values libvpx gives them.
    ''' </summary>
    Public Enum vpx_codec_err_t
        VPX_CODEC_OK = 0
        VPX_CODEC_UNSUP_BITSTREAM = 5
        VPX_CODEC_CORRUPT_FRAME = 7
    End Enum

    ''' <summary>
    ''' Strides are in bytes. UYVY packs two bytes per pixel and I420 halves the chroma in both
    ''' directions, so a 1920x1080 frame uses a source stride of 3840, a Y stride of 1920, and U and
    ''' V strides of 960 with 540 rows each.
    ''' </summary>
    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function UYVYToI420(ByVal src_uyvy As IntPtr, ByVal src_stride_uyvy As Integer,
                                 ByVal dst_y As IntPtr, ByVal dst_stride_y As Integer,
                                 ByVal dst_u As IntPtr, ByVal dst_stride_u As Integer,
                                 ByVal dst_v As IntPtr, ByVal dst_stride_v As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

    <DllImport(DLL, CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function I420ToUYVY(ByVal src_y As IntPtr, ByVal src_stride_y As Integer,
                                 ByVal src_u As IntPtr, ByVal src_stride_u As Integer,
                                 ByVal src_v As IntPtr, ByVal src_stride_v As Integer,
                                 ByVal dst_frame As IntPtr, ByVal dst_stride_frame As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

    ''' <summary>
    ''' The remaining declarations alias UYVYToI420 and I420ToUYVY through EntryPoint, swapping
    ''' IntPtr for Byte() per buffer. A Byte() argument is pinned and passed as a pointer to its
    ''' first element, so conversion output is written straight into the managed array.
    ''' </summary>
    <DllImport(DLL, EntryPoint:="UYVYToI420", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function UYVYToI420B(ByVal src_uyvy() As Byte, ByVal src_stride_uyvy As Integer,
                                 ByVal dst_y() As Byte, ByVal dst_stride_y As Integer,
                                 ByVal dst_u() As Byte, ByVal dst_stride_u As Integer,
                                 ByVal dst_v() As Byte, ByVal dst_stride_v As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="UYVYToI420", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function UYVYToI420BP(ByVal src_uyvy() As Byte, ByVal src_stride_uyvy As Integer,
                                 ByVal dst_y As IntPtr, ByVal dst_stride_y As Integer,
                                 ByVal dst_u As IntPtr, ByVal dst_stride_u As Integer,
                                 ByVal dst_v As IntPtr, ByVal dst_stride_v As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="I420ToUYVY", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function I420ToUYVYB(ByVal src_y() As Byte, ByVal src_stride_y As Integer,
                                 ByVal src_u() As Byte, ByVal src_stride_u As Integer,
                                 ByVal src_v() As Byte, ByVal src_stride_v As Integer,
                                 ByVal dst_frame() As Byte, ByVal dst_stride_frame As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

    <DllImport(DLL, EntryPoint:="UYVYToI420", CallingConvention:=CallingConvention.Cdecl)>
    Public Shared Function UYVYToI420PB(ByVal src_uyvy As IntPtr, ByVal src_stride_uyvy As Integer,
                                 ByVal dst_y() As Byte, ByVal dst_stride_y As Integer,
                                 ByVal dst_u() As Byte, ByVal dst_stride_u As Integer,
                                 ByVal dst_v() As Byte, ByVal dst_stride_v As Integer,
                                 ByVal width As Integer, ByVal height As Integer) As Integer
    End Function

End Class
