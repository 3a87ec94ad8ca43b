/*
 * Writes VP8 frames into an IVF file. DoWriteHeader lays down a 32-byte header whose width,
 * height, clock rate and frame count start as zeros. DoWrite appends frames only after it has seen
 * a key frame, and it takes width, height and clock rate from that first key frame. DoUpdateHeader
 * then writes those values and the frame count back into the header at fixed offsets.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Ivf
{
    /// <summary>
    /// A VP8 IVF video recorder.
    /// </summary>
    [ComVisible(true)]
    public class VideoRecorder : VALMEBEX.IceLink.VideoRecorder
    {
        private int _FrameCount;
        private int _Width;
        private int _Height;
        private int _ClockRate;
        private volatile bool _KeyFrameWritten;
        private const int _TicksPerMillisecond = 10000;

        /// <summary>
        /// Creates a video recorder.
        /// </summary>
        /// <param name="path">The path.</param>
        public VideoRecorder(string path)
            : base(path)
        {
        }

        /// <summary>
        /// The field sizes add up to 32 bytes (4+2+2+4+2+2+4+4+4+4), which matches the header
        /// length written here. The zeros are placeholders that DoUpdateHeader overwrites.
        /// </summary>
        protected override void DoWriteHeader()
        {
            FileStream.Write(Encoding.UTF8.GetBytes("DKIF"));
            FileStream.Write16(0); //version
            FileStream.Write16(32); //header length
            FileStream.Write(Encoding.UTF8.GetBytes("VP80"));
            FileStream.Write16((ushort)0); //width
            FileStream.Write16((ushort)0); //height
            FileStream.Write32((uint)0); //clock rate
            FileStream.Write32((uint)1); //clock scale
            FileStream.Write32((uint)0); //frame count
            FileStream.Write32((uint)0); //unused
        }

        protected override void DoUpdateHeader()
        {
            // The offsets follow the layout written by DoWriteHeader. Signature, version, length
            // and codec bytes put width at 12 and height at 14. Clock rate is at 16, and the frame
            // count is at 24, after the 4-byte scale at 20.
            FileStream.Write16To(12, _Width);
            FileStream.Write16To(14, _Height);
            FileStream.Write32To(16, _ClockRate);
            FileStream.Write32To(24, _FrameCount);
        }

        protected override bool DoWrite(VideoBuffer buffer, long presentationTimestamp)
        {
            // Frames are refused with false until the first key frame arrives. That key frame sets
            // width, height and clock rate once.
            if (!_KeyFrameWritten && Vp8.Utility.IsKeyFrame(buffer.DataBuffers[0]))
            {
                //only take dimensions and rate from fully-assembled, valid key frames
                _ClockRate = buffer.Format.ClockRate;
                _Width = Vp8.Utility.DeriveWidth(buffer.DataBuffers[0]);
                _Height = Vp8.Utility.DeriveHeight(buffer.DataBuffers[0]);
                _KeyFrameWritten = true;
            }

            var bufferDataBuffer = buffer.DataBuffer;
            if (_KeyFrameWritten)
            {
                // Each frame record is a 12-byte prefix, made of a 4-byte payload length and an
                // 8-byte timestamp, followed by the payload.
                FileStream.Write32(bufferDataBuffer.Length);
                FileStream.Write64(presentationTimestamp);
                FileStream.Write(bufferDataBuffer.Data, bufferDataBuffer.Index, bufferDataBuffer.Length);
                _FrameCount += 1;
                return true;
            }
            return false;
        }
    }
}
