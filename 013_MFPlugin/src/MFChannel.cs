/*
 * Represents the single capture channel of a Media Foundation device. It creates the device's
 * media source when first needed and wraps it in a source reader with converters disabled. It then
 * negotiates a video format by scanning the reader's native media types on the first video stream
 * and making the matching one current. CreateStream hands that reader to one MFStream at a time.
 * Disposing the stream calls DestroyStream, which releases the reader and media source, so the
 * next SetVideoFormat or CreateStream builds them again. The audio format is a fixed default set
 * only in the constructor.
 */
using System;
using AVSDK;
using MediaFoundation;
using MediaFoundation.ReadWrite;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;
using System.Runtime.InteropServices;
using System.Drawing;

namespace MFPlugin
{
    public class MFChannel : AVChannel {
        /// <summary>
        /// Format reported by GetVideoFormat: the constructor defaults until SetVideoFormat stores
        /// a format that a native media type matched.
        /// </summary>
        private AVVideoFormat m_Video;

        private AVAudioFormat m_Audio;

        /// <summary>
        /// Reader over m_Driver; null until CreateSource succeeds and again after DestroySource,
        /// which is why callers test it before use.
        /// </summary>
        private IMFSourceReader2 m_Source;

        /// <summary>
        /// The one stream handed out; while it is set, SetVideoFormat and CreateStream both refuse
        /// to run.
        /// </summary>
        private MFStream m_ActiveStream;

        public override string Name
        {
            get
            {
                return m_Device.Name;
            }
        }

        /// <summary>
        /// Calls DestroySource first so an earlier reader and media source are released before new
        /// ones replace them. Disabling converters makes the reader offer only the device's native
        /// types, which is why IsFormatSupported can compare subtypes, sizes and rates directly
        /// against what the device produces.
        /// </summary>
        internal void CreateSource() {
            DestroySource();
            MFDevice mf = (MFDevice)m_Device;

            IMFSourceReader2 reader = null;

            int hr;

            // Activate device
            object driver;
            hr = mf.Activate.ActivateObject(typeof(IMFMediaSource).GUID, out driver);
            m_Driver = (IMFMediaSource)driver;
            if (hr != 0)
                throw new Exception("Unable to activate Media Foundation device: " + Conversion.Hex(hr));

            IMFAttributes attr = null;
            hr = MFExtern.MFCreateAttributes(out attr, 1);
            try
            {
                attr.SetUINT32(MFAttributesClsid.MF_READWRITE_DISABLE_CONVERTERS, 1);

                IMFSourceReader sourceReader;
                hr = MFExtern.MFCreateSourceReaderFromMediaSource(m_Driver, attr, out sourceReader);
                // The cast queries the new reader for the PreserveSig interface that the rest of
                // the class calls through.
                reader = (IMFSourceReader2)sourceReader;
                if (hr != 0)
                    throw new Exception("Unable to create source reader for device: " + Conversion.Hex(hr));

                // Update active driver
                m_Source = reader;
            }
            finally
            {
                // The attributes are needed only while the reader is created, so they are released
                // whether creation succeeded or threw.
                Marshal.ReleaseComObject(attr);
            }
        }

        private IMFMediaSource m_Driver;

        public IMFMediaSource Driver
        {
            get
            {
                return m_Driver;
            }
        }

        /// <summary>
        /// Releases the media source and then the reader. Only when a reader existed does it also
        /// shut down the activation object, so the next ActivateObject has to create a new media
        /// source rather than reuse the old one.
        /// </summary>
        private void DestroySource() {
            if (m_Driver != null) {
                Marshal.ReleaseComObject(m_Driver);
                m_Driver = null;
            }

            if (m_Source != null)
            {
                Marshal.ReleaseComObject(m_Source);

                m_Source = null;

                // Force a resync of the source device.
                MFDevice mf = (MFDevice)m_Device;
                if (mf.Activate != null)
                    mf.Activate.ShutdownObject();
            }
        }

        /// <summary>
        /// Defaults are 1280x720 progressive at 30 fps in YUV. The stride is 1280 * 2 = 2560 bytes,
        /// two bytes per pixel, and the checked multiply throws on overflow. Audio is 16-bit stereo
        /// at 48000 Hz in integer samples.
        /// </summary>
        public MFChannel(MFDevice dev) : base(dev) {
            m_Video.ColorSpace = AVColorSpace.AVColorSpace_YUV;
            m_Video.Dimensions = new Size(1280, 720);
            m_Video.FieldFormat = AVFieldFormat.AVFieldFormat_Progressive;
            m_Video.FrameRate = 30.0F;
            m_Video.Stride = checked(m_Video.Dimensions.Width * 2);

            m_Audio.BitRate = 16;
            m_Audio.Channels = 2;
            m_Audio.SampleRate = 48000;
            m_Audio.Float = false;
        }

        /// <summary>
        /// YUV maps to YUY2, NV12 to NV12 and RGB to RGB32; any other color space falls through to
        /// UYVY.
        /// </summary>
        private Guid GetGUIDFromColorSpace(AVColorSpace c) {
            switch (c)
            {
                case AVColorSpace.AVColorSpace_NV12:
                    return MFMediaType.NV12;

                case AVColorSpace.AVColorSpace_RGB:
                    return MFMediaType.RGB32;

                case AVColorSpace.AVColorSpace_YUV:
                    return MFMediaType.YUY2;

                default:
                    return MFMediaType.UYVY;
            }
        }

        /// <summary>
        /// Tries the requested color space first, then YUV, then NV12, keeping the requested size,
        /// rate and field format. The first match is stored, and IsFormatSupported has by then also
        /// made it the reader's current type. Example: a 1920x1080 RGB request checks RGB32, then
        /// YUY2, then NV12 at 1920x1080. A YUV request checks YUY2 twice.
        /// </summary>
        public override void SetVideoFormat(AVVideoFormat fmt) {
            if (m_ActiveStream != null)
                throw new Exception("Device is already in use.");

            // Create the media source?
            if (m_Source == null)
                CreateSource();

            // Check if preferred format is supported
            if (IsFormatSupported(fmt))
            {
                m_Video = fmt;
                return;
            }

            // Try other formats
            fmt.ColorSpace = AVColorSpace.AVColorSpace_YUV;
            if (IsFormatSupported(fmt))
            {
                m_Video = fmt;
                return;
            }

            fmt.ColorSpace = AVColorSpace.AVColorSpace_NV12;
            if (IsFormatSupported(fmt))
            {
                m_Video = fmt;
                return;
            }

            // Nothing found
            throw new Exception("Video format not supported by device");
        }

        /// <summary>
        /// Walks native type indices 0 to 1000 on the first video stream. The first nonzero result,
        /// such as running past the last type, ends the scan with false. A type counts only if
        /// subtype, frame size, rounded frame rate and interlace mode all match and
        /// SetCurrentMediaType accepts it. If that call fails, the scan goes on to the next index.
        /// </summary>
        private bool IsFormatSupported(AVVideoFormat fmt) {
            int i, r;
            for (i = 0; i <= 1000; i++)
            {
                IMFMediaType mt = null;

                // Get the media type
                r = m_Source.GetNativeMediaType(MFDevice.MF_SOURCE_READER_FIRST_VIDEO_STREAM, i, out mt);
                if (r != 0)
                    return false;

                try
                {
                    // Check if video stream is same as requested
                    Guid guidSubType = new Guid();

                    int rr = mt.GetGUID(MFAttributesClsid.MF_MT_SUBTYPE, out guidSubType);

                    if (rr ==  0 && guidSubType == GetGUIDFromColorSpace(fmt.ColorSpace)) {
                        // Read the size and frame rate
                        ulong value = 0;
                        long raw;
                        r = mt.GetUINT64(MFAttributesClsid.MF_MT_FRAME_SIZE, out raw);
                        value = (ulong)raw;
                        if (r == 0)
                        {
                            // Width/height passed to function in high/low order
                            decimal cx = value >> 32;
                            decimal cy = (value & 0xFFFFFFFFUL);
                            if (decimal.Compare(cx, fmt.Dimensions.Width) == 0 && decimal.Compare(cy, fmt.Dimensions.Height) == 0)
                            {
                                // Frame check
                                value = 0;
                                r = mt.GetUINT64(MFAttributesClsid.MF_MT_FRAME_RATE, out raw);
                                value = (ulong)raw;
                                if (r == 0)
                                {
                                    // Framerate passed to function in high/low order
                                    double framerate = value >> 32;
                                    double ff = (value & 0xFFFFFFFFUL);

                                    if ( Math.Round((double)(float)(framerate / ff)) == System.Math.Round((double)fmt.FrameRate) )
                                    {
                                        MFVideoInterlaceMode field = MFVideoInterlaceMode.MFVideoInterlace_Progressive;
                                        int tmp = (int)field;
                                        mt.GetUINT32(MFAttributesClsid.MF_MT_INTERLACE_MODE, out tmp);
                                        field = (MFVideoInterlaceMode)tmp;
                                        // Progressive means no interlacing present though, while the other format
                                        // flags specifically define the field orders, which obviously won't be available
                                        if (InterlacedModeMatch(field, fmt.FieldFormat))
                                        {
                                            // Found the format, so select it for output
                                            if (m_Source.SetCurrentMediaType(MFDevice.MF_SOURCE_READER_FIRST_VIDEO_STREAM, IntPtr.Zero, mt) == 0)
                                            {
                                                return true;
                                            }
                                        }
                                    }
                                }
                            }
                        }
                    }
                }
                finally
                {
                    // Each enumerated type is released after its checks, including the one just
                    // passed to SetCurrentMediaType.
                    Marshal.ReleaseComObject(mt);
                }
            }

            return false;
        }

        /// <summary>
        /// An interlaced request accepts either field order. A progressive request also accepts the
        /// mixed mode, so a camera that reports MixedInterlaceOrProgressive satisfies it. Every
        /// other pairing returns false.
        /// </summary>
        private bool InterlacedModeMatch(MFVideoInterlaceMode i, AVFieldFormat f) {
            switch (f)
            {
                case AVFieldFormat.AVFieldFormat_Interlaced:
                    if (i == MFVideoInterlaceMode.MFVideoInterlace_FieldInterleavedUpperFirst || i == MFVideoInterlaceMode.MFVideoInterlace_FieldInterleavedLowerFirst)
                        return true;
                    break;
                case AVFieldFormat.AVFieldFormat_Progressive:
                    if (i == MFVideoInterlaceMode.MFVideoInterlace_Progressive || i == MFVideoInterlaceMode.MFVideoInterlace_MixedInterlaceOrProgressive)
                        return true;
                    break;
            }

            return false;
        }

        /// <summary>
        /// Reports one fixed connector; the connector getters below return the same fixed values.
        /// </summary>
        public override AVVideoConnector[] GetSupportedVideoConnectors()
        {
            AVVideoConnector[] list = new AVVideoConnector[1];
            list[0] = AVVideoConnector.AVVideoConnector_USB;
            return list;
        }

        public override AVAudioConnector[] GetSupportedAudioConnectors() {
            AVAudioConnector[] list = new AVAudioConnector[1];
            list[0] = AVAudioConnector.AVAudioConnector_RCA;
            return list;
        }

        public override AVVideoConnector GetVideoConnector()
        {
            return AVVideoConnector.AVVideoConnector_USB;
        }

        public override AVAudioConnector GetAudioConnector()
        {
            return AVAudioConnector.AVAudioConnector_RCA;
        }

        public override AVVideoFormat GetVideoFormat()
        {
            return m_Video;
        }

        public override AVAudioFormat GetAudioFormat()
        {
            return m_Audio;
        }

        /// <summary>
        /// Creates the reader if needed but selects no media type. Unless SetVideoFormat ran first,
        /// the reader delivers its current type while GetVideoFormat still reports m_Video. The
        /// stream shares the reader with this channel, and this channel still releases it.
        /// </summary>
        public override AVStream CreateStream() {
            if (m_ActiveStream != null)
                throw new Exception("Device is already in use");

            // Create the media source?
            if (m_Source == null)
                CreateSource();

            // Create new stream for this channel
            m_ActiveStream = new MFStream(this, m_Source);

            return m_ActiveStream;
        }

        /// <summary>
        /// Called when the stream is disposed. It tears down the source along with the stream, so a
        /// later CreateStream gets a fresh reader on which no media type has been set, while
        /// m_Video keeps its last value.
        /// </summary>
        internal void DestroyStream() {
            if (m_ActiveStream != null)
            {
                // Destroy the stream
                DestroySource();

                m_ActiveStream = null;
            }
        }

        /// <summary>
        /// Releases only the COM objects held here before base disposal.
        /// </summary>
        protected override void DisposeInternal() {
            DestroySource();

            base.DisposeInternal();
        }
    }
}
