// Stand-in for the MediaFoundation.NET interop library: the Media Foundation declarations the MF plug-in calls.
using System;
using System.Runtime.InteropServices;
using System.Text;
using MediaFoundation.ReadWrite;

namespace MediaFoundation
{
    // Slots a caller never uses are held by _VtblGap placeholders so that each declared method
    // keeps its place in the native vtable.

    [ComImport, Guid("2cd2d921-c447-44a7-a13c-4adabfc247e3"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFAttributes
    {
        void _VtblGap1_18();

        [PreserveSig]
        int SetUINT32([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, int unValue);

        void _VtblGap2_2();

        [PreserveSig]
        int SetGUID([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, [In, MarshalAs(UnmanagedType.LPStruct)] Guid guidValue);
    }

    [ComImport, Guid("7FEE9E9A-4A89-47a6-899C-B6A53A70FB67"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFActivate : IMFAttributes
    {
        void _VtblGap3_9();

        [PreserveSig]
        int GetString([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, [Out, MarshalAs(UnmanagedType.LPWStr)] StringBuilder pwszValue, int cchBufSize, out int pcchLength);

        void _VtblGap4_20();

        [PreserveSig]
        int ActivateObject([In, MarshalAs(UnmanagedType.LPStruct)] Guid riid, [MarshalAs(UnmanagedType.Interface)] out object ppv);

        [PreserveSig]
        int ShutdownObject();
    }

    [ComImport, Guid("44ae0fa8-ea31-4109-8d2e-4cae4997c555"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFMediaType : IMFAttributes
    {
        void _VtblGap5_4();

        [PreserveSig]
        int GetUINT32([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, out int punValue);

        [PreserveSig]
        int GetUINT64([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, out long punValue);

        void _VtblGap6_1();

        [PreserveSig]
        int GetGUID([In, MarshalAs(UnmanagedType.LPStruct)] Guid guidKey, out Guid pguidValue);
    }

    [ComImport, Guid("c40a00f2-b93a-4d80-ae8c-5a1c634f58e4"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFSample : IMFAttributes
    {
        void _VtblGap7_36();

        [PreserveSig]
        int GetBufferCount(out int pdwBufferCount);

        [PreserveSig]
        int GetBufferByIndex(int dwIndex, out IMFMediaBuffer ppBuffer);
    }

    [ComImport, Guid("045FA593-8799-42b8-BC8D-8968C6453507"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFMediaBuffer
    {
        void _VtblGap1_2();

        [PreserveSig]
        int GetCurrentLength(out int pcbCurrentLength);
    }

    [ComImport, Guid("7DC9D5F9-9ED9-44ec-9BBF-0600BB589FBB"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMF2DBuffer
    {
        [PreserveSig]
        int Lock2D(out IntPtr pbScanline0, out int plPitch);

        [PreserveSig]
        int Unlock2D();
    }

    /// <summary>
    /// Declares no methods, unlike MediaFoundation.NET, whose IMFMediaSource carries the event,
    /// start, stop, pause and shutdown methods; here an instance can only be passed along, as to
    /// MFCreateSourceReaderFromMediaSource.
    /// </summary>
    [ComImport, Guid("279a808d-aec7-40c8-9c6b-a6b492c78a66"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFMediaSource
    {
    }

    public static class MFExtern
    {
        [DllImport("mfplat.dll", ExactSpelling = true)]
        public static extern int MFCreateAttributes(out IMFAttributes ppMFAttributes, int cInitialSize);

        [DllImport("mfreadwrite.dll", ExactSpelling = true)]
        public static extern int MFCreateSourceReaderFromMediaSource(IMFMediaSource pMediaSource, IMFAttributes pAttributes, out IMFSourceReader ppSourceReader);
    }

    public static class MFAttributesClsid
    {
        public static readonly Guid MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE = new Guid("c60ac5fe-252a-478f-a0ef-bc8fa5f7cad3");
        public static readonly Guid MF_DEVSOURCE_ATTRIBUTE_FRIENDLY_NAME = new Guid("60d0e559-52f8-4fa2-bbce-acdb34a8ec01");
        public static readonly Guid MF_READWRITE_DISABLE_CONVERTERS = new Guid("98d5b065-1374-4847-8d5d-31520fee7156");
        public static readonly Guid MF_MT_SUBTYPE = new Guid("f7e34c9a-42e8-4714-b74b-cb29d72c35e5");
        public static readonly Guid MF_MT_FRAME_SIZE = new Guid("1652c33d-d6b2-4012-b834-72030849a37d");
        public static readonly Guid MF_MT_FRAME_RATE = new Guid("c459a2e8-3d2c-4e44-b132-fee5156c7bb0");
        public static readonly Guid MF_MT_INTERLACE_MODE = new Guid("e2724bb8-e676-4806-b4b2-a8d6efb44ccd");
    }

    public static class CLSID
    {
        public static readonly Guid MF_DEVSOURCE_ATTRIBUTE_SOURCE_TYPE_VIDCAP_GUID = new Guid("8ac3587a-4ae7-42d8-99e0-0a6013eef90f");
    }

    /// <summary>
    /// Video subtypes: a four-character code (or D3D format number) in the base media GUID.
    /// </summary>
    public static class MFMediaType
    {
        public static readonly Guid NV12 = new Guid("3231564E-0000-0010-8000-00AA00389B71");
        public static readonly Guid RGB32 = new Guid("00000016-0000-0010-8000-00AA00389B71");
        public static readonly Guid YUY2 = new Guid("32595559-0000-0010-8000-00AA00389B71");
        public static readonly Guid UYVY = new Guid("59565955-0000-0010-8000-00AA00389B71");
    }

    /// <summary>
    /// Only four modes are declared, whereas Media Foundation also defines Unknown as 0 and the
    /// single-field modes 5 and 6, which a value read from a media type can still hold.
    /// </summary>
    public enum MFVideoInterlaceMode
    {
        MFVideoInterlace_Progressive = 2,
        MFVideoInterlace_FieldInterleavedUpperFirst = 3,
        MFVideoInterlace_FieldInterleavedLowerFirst = 4,
        MFVideoInterlace_MixedInterlaceOrProgressive = 7
    }
}

namespace MediaFoundation.ReadWrite
{
    /// <summary>
    /// Empty, unlike the library's IMFSourceReader, which declares methods such as ReadSample and
    /// SetCurrentMediaType; this stub can only hold a created reader.
    /// </summary>
    [ComImport, Guid("70ae66f2-c809-4e4f-8915-bdcb406b7993"), InterfaceType(ComInterfaceType.InterfaceIsIUnknown)]
    public interface IMFSourceReader
    {
    }
}

namespace MediaFoundation.Misc
{
    /// <summary>
    /// PROPVARIANT: the type tag, three reserved words and the value union.
    /// </summary>
    [StructLayout(LayoutKind.Sequential)]
    public class PropVariant
    {
        private ushort m_Type;
        private ushort m_Reserved1, m_Reserved2, m_Reserved3;
        private IntPtr m_Value;
        private int m_Value2;
    }
}
