/*
 * Delivers captured video frames from the reader its channel shares with it. Each Receive makes a
 * blocking read of the next sample from the first video stream and locks the sample's first buffer
 * as a 2D buffer. It then returns a reused AVBuffer that points into the locked memory. The lock
 * lasts until the next Receive or until disposal, so callers must finish with a frame before
 * asking for another. Audio is never filled and sending is not supported.
 */
using System;
using System.Runtime.InteropServices;
using AVSDK;
using MediaFoundation;
using Microsoft.VisualBasic.CompilerServices;

namespace MFPlugin
{
    public class MFStream : AVStream {
        private IMFSourceReader2 m_Source;

        /// <summary>
        /// One buffer is reused for every frame. Its format is copied from the channel at
        /// construction, which cannot change while this stream exists.
        /// </summary>
        private AVBuffer m_Buffer;

        /// <summary>
        /// Kept locked so the pointer given out in m_Buffer stays valid after the sample is
        /// released.
        /// </summary>
        private IMF2DBuffer m_LockedBuffer;

        public MFStream(MFChannel c, IMFSourceReader2 source) : base(c) {
            m_Source = source;
            m_Buffer = new AVBuffer();
            m_Buffer.VideoFormat = c.GetVideoFormat();
        }

        public override void Receive(ref AVBuffer video, ref AVBuffer audio) {
            // Unlocks the previous frame first, so the pointer returned by the last call is no
            // longer valid.
            ReleaseLockedBuffer();

            // Receive a sample - this could take some time
            int actual = 0;
            int streamFlags = 0;
            long time = 0;
            IMFSample sample = null;

            // A successful read can still return no sample, for example on a stream tick. Then,
            // and on any failure, video is left unchanged.
            if (m_Source.ReadSample(MFDevice.MF_SOURCE_READER_FIRST_VIDEO_STREAM, 0, out actual, out streamFlags, out time, out sample) == 0 && sample != null)
            {
                try
                {
                    // Extract the video data from the sample
                    uint cnt = 0;
                    int scnt = (int)cnt;
                    int rr = sample.GetBufferCount(out scnt);
                    cnt = (uint)scnt;

                    if (rr == 0 && cnt > 0)
                    {
                        IMFMediaBuffer mb = null;
                        if (sample.GetBufferByIndex(0, out mb) == 0)
                        {
                            // Video data is in the first buffer of the sample
                            int currentLength = 0;

                            if (mb.GetCurrentLength(out currentLength) == 0)
                            {
                                try
                                {
                                    // The cast queries the buffer for its 2D interface. If that
                                    // fails, the exception is swallowed by the catch below and no
                                    // frame is returned.
                                    m_LockedBuffer = (IMF2DBuffer)mb;

                                    IntPtr ptr = IntPtr.Zero;
                                    int pitch = 0;
                                    if (m_LockedBuffer.Lock2D(out ptr, out pitch) == 0)
                                    {
                                        m_Buffer.MemoryPtr = ptr;
                                        // The size comes from the buffer's current length. The
                                        // stride takes the pitch from Lock2D, which can differ
                                        // from the default width * 2, for example when rows are
                                        // padded.
                                        m_Buffer.MemorySize = currentLength;
                                        m_Buffer.ValidMemorySize = currentLength;
                                        m_Buffer.VideoFormat.Stride = pitch;
                                        m_Buffer.Timestamp = time;
                                        video = m_Buffer;
                                    }
                                }
                                catch (Exception ex)
                                {
                                }
                            }
                        }
                    }
                }
                finally
                {
                    // Only the sample is released here. The media buffer is still held through
                    // m_LockedBuffer, so its memory outlives the sample.
                    Marshal.ReleaseComObject(sample);
                }
            }
        }

        /// <summary>
        /// Unlocks before releasing, since the buffer's memory must be unlocked while this
        /// reference still exists.
        /// </summary>
        private void ReleaseLockedBuffer() {
            if (m_LockedBuffer != null)
            {
                m_LockedBuffer.Unlock2D();
              
                Marshal.ReleaseComObject(m_LockedBuffer);
                m_LockedBuffer = null;
            }
        }

        public override void SendBegin(ref AVBuffer video, ref AVBuffer audio)
        {
            // Not supported
        }

        public override void SendEnd()
        {
            // Not supported
        }

        /// <summary>
        /// Errors while unlocking are ignored so the channel teardown below still runs. m_Source is
        /// only set to null and not released because the channel owns the reader and releases it in
        /// DestroyStream.
        /// </summary>
        protected override void DisposeInternal() {
            try
            {
                ReleaseLockedBuffer();
            }
            catch (Exception ex)
            {
            }

            // Release the source
            m_Source = null;

            // Destroy device in active channel
            MFChannel src = (MFChannel)m_Channel;
            if (src != null)
                src.DestroyStream();

            base.DisposeInternal();
        }
    }
}
