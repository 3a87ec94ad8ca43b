/*
 * Declares a direct P/Invoke to Mfreadwrite.dll's MFCreateSourceReaderFromMediaSource that returns
 * the new reader as a raw interface pointer.
 */
using System;
using System.Runtime.InteropServices;
using MediaFoundation;
using MediaFoundation.ReadWrite;

namespace MFPlugin
{
    public class MFHelper
    {
        [DllImport("Mfreadwrite.dll")]
        public static extern int MFCreateSourceReaderFromMediaSource(IMFMediaSource pMediaSource, IMFAttributes pAttributes, [Out]out IntPtr ppSourceReader);
    }
}
