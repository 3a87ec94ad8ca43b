/*
 * COM interop view of the Media Foundation source reader, declared with PreserveSig so each method
 * returns its HRESULT as an int instead of throwing. The channel casts the library's
 * IMFSourceReader to this interface, which is a QueryInterface for the Guid attribute's id, and
 * then checks every result against zero itself.
 */
using MediaFoundation;
using MediaFoundation.Misc;
using System;
using System.Runtime.CompilerServices;
using System.Runtime.InteropServices;
using System.Security;

namespace MFPlugin
{
    /// <summary>
    /// For an InterfaceIsIUnknown ComImport interface the methods bind by declaration order, so
    /// they must stay in the native vtable order; adding, removing or reordering one makes calls
    /// land on the wrong native method.
    /// </summary>
    [System.Runtime.InteropServices.Guid("70ae66f2-c809-4e4f-8915-bdcb406b7993"), System.Runtime.InteropServices.InterfaceType(System.Runtime.InteropServices.ComInterfaceType.InterfaceIsIUnknown), System.Runtime.InteropServices.ComImport]
    public interface IMFSourceReader2 {
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetStreamSelection(int dwStreamIndex, [MarshalAs(UnmanagedType.Bool)] out bool pfSelected);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetStreamSelection(int dwStreamIndex, [MarshalAs(UnmanagedType.Bool)] bool fSelected);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetNativeMediaType(int dwStreamIndex, int dwMediaTypeIndex, out IMFMediaType ppMediaType);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetCurrentMediaType(int dwStreamIndex, out IMFMediaType ppMediaType);

        /// <summary>
        /// Callers pass IntPtr.Zero for the reserved pointer.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetCurrentMediaType(int dwStreamIndex, IntPtr pdwReserved, IMFMediaType pMediaType);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int SetCurrentPosition([MarshalAs(UnmanagedType.LPStruct), In] Guid guidTimeFormat, [In] PropVariant varPosition);

        /// <summary>
        /// MFStream calls this with control flags 0, which makes the read block until a sample or a
        /// status is available.
        /// </summary>
        [MethodImpl(MethodImplOptions.PreserveSig)]
        int ReadSample(int dwStreamIndex, int dwControlFlags, out int pdwActualStreamIndex, out int pdwStreamFlags, out long pllTimestamp, out IMFSample ppSample);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int Flush(int dwStreamIndex);

        [MethodImpl(MethodImplOptions.PreserveSig)]
        int GetServiceForStream(int dwStreamIndex, [MarshalAs(UnmanagedType.LPStruct), In] Guid guidService, [MarshalAs(UnmanagedType.LPStruct), In] Guid riid, [MarshalAs(UnmanagedType.IUnknown)] out object ppvObject);
    }
}
