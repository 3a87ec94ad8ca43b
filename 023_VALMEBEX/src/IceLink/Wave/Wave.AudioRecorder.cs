/*
 * Writes audio frames to a WAVE file. A 44-byte header is written first with placeholder sizes,
 * and payload bytes are then appended as received. DoUpdateHeader later patches the sizes from a
 * running byte count. The input format's codec fixes the header's format tag and bit depth.
 */
using System;

namespace VALMEBEX.IceLink.Wave
{
    /// <summary>
    /// Represents a recorder of audio frames to a WAVE RIFF file.
    /// </summary>
    /// <remarks>
    /// See <a href="http://www.sonicspot.com/guide/wavefiles.html">http://www.sonicspot.com/guide/wavefiles.html</a> for the WAVE file format specification.
    /// </remarks>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AudioRecorder : VALMEBEX.IceLink.AudioRecorder
    {
        /// <summary>
        /// Supplies the channel count and clock rate written into the fmt chunk.
        /// </summary>
        private AudioFormat _InputFormat;
        /// <summary>
        /// The constructor sets exactly one of these three flags or throws; DoWriteHeader reads
        /// them to pick the format tag and bits per sample.
        /// </summary>
        private bool _IsPcmu = false;
        private bool _IsPcma = false;
        private bool _IsPcm = false;
        /// <summary>
        /// Total payload bytes written so far; it becomes the data chunk length and feeds the RIFF
        /// chunk size.
        /// </summary>
        private long _DataSize = 0;
        /// <summary>
        /// Payload starts right after these 44 bytes; the RIFF size field counts everything after
        /// the first 8 bytes, hence the minus 8 used below.
        /// </summary>
        private long _HeaderSize = 44;

        public AudioRecorder(string path, AudioFormat inputFormat) : base(path)
        {
            _InputFormat = inputFormat;
            // PCMU is checked before PCMA and plain PCM, and a format matching none of them
            // throws.
            if (inputFormat.IsPcmu)
            {
                _IsPcmu = true;
            }
            else if (inputFormat.IsPcma)
            {
                _IsPcma = true;
            }
            else if (inputFormat.IsPcm)
            {
                _IsPcm = true;
            }
            else
            {
                throw new Exception(string.Format("WAVE audio recorder does not support the '{0}' codec.", inputFormat.Name));
            }
        }

        protected override bool DoWrite(AudioBuffer buffer, long presentationTimestamp)
        {
            // Bytes are copied unchanged, so the file holds the codec's samples as received; the
            // count grows only when a file is present, so it matches what was actually written.
            var actualPcm = buffer.DataBuffer;
            if (File != null)
            {
                _DataSize += actualPcm.Length;
                FileStream.Write(actualPcm.Data, actualPcm.Index, actualPcm.Length);
            }

            return true;
        }

        protected override void DoWriteHeader()
        {
            // Layout: RIFF size at 4, fmt chunk from 12, format tag at 20, channels at 22, sample
            // rate at 24, byte rate at 28, block align at 32, bit depth at 34, data size at 40.
            var headerStream = new DataBufferStream((int)_HeaderSize, true);
            //HEADER BEGIN
            headerStream.Write8('R');
            headerStream.Write8('I');
            headerStream.Write8('F');
            headerStream.Write8('F');
            //4  byte RIFF chunk size, updated when the recording is closed
            headerStream.Write32(_HeaderSize - 8/*44 - 8*/);
            headerStream.Write8('W');
            headerStream.Write8('A');
            headerStream.Write8('V');
            headerStream.Write8('E');
            headerStream.Write8('f');
            headerStream.Write8('m');
            headerStream.Write8('t');
            headerStream.Write8(' ');
            //4  byte wavSubChunkLengthSpecifier = wavBody_subChunkLength (below)
            headerStream.Write32(16);
            //FMT BEGIN
            int bitsPerSample = 0;
            // Example: 16-bit PCM, 2 channels, 48000 Hz gives byte rate 48000 * 2 * 2 = 192000 and
            // block align 4; PCMU and PCMA use 1 byte per sample.
            if (_IsPcm)
            {
                //2  byte wavBody_subChunkFormat = 1;
                headerStream.Write16(1);
                bitsPerSample = 16;
            }
            else if (_IsPcmu)
            {
                //2  byte wavBody_subChunkFormat = 7;
                headerStream.Write16(7);
                bitsPerSample = 8;
            }
            else if (_IsPcma)
            {
                //2  byte wavBody_subChunkFormat = 6;
                headerStream.Write16(6);
                bitsPerSample = 8;
            }
            //2  byte wavBody_subChunkChannelCount = 2;
            headerStream.Write16(_InputFormat.ChannelCount);
            //4  byte wavBody_subChunkSampleRate = 44100;
            headerStream.Write32(_InputFormat.ClockRate);
            //4  byte wavBody_subChunkByteRate = wavBody_subChunkSampleRate * sizeof(short wavBody_subChunkChannelCount) * sizeof(short wavBody_subChunkBitDepth) / sizeof(byte);
            headerStream.Write32((_InputFormat.ClockRate * _InputFormat.ChannelCount * (bitsPerSample / 8)));
            //2  byte wavBody_subChunkBlockAlign = wavBody_subChunkChannelCount * wavBody_subChunkBitDepth / sizeof(byte);
            headerStream.Write16((_InputFormat.ChannelCount * (bitsPerSample / 8)));
            if (_IsPcm)
            {
                //2  byte wavBody_subChunkBitDepth = 16;
                headerStream.Write16(bitsPerSample);
            }
            else if (_IsPcmu || _IsPcma)
            {
                //2  byte wavBody_subChunkBitDepth = 8;
                headerStream.Write16(bitsPerSample);
            }
            //FMT END
            headerStream.Write8('d');
            headerStream.Write8('a');
            headerStream.Write8('t');
            headerStream.Write8('a');
            //4  byte data chunk length, updated when the recording is closed
            headerStream.Write32(0);
            //HEADER END
            if (File != null)
            {
                FileStream.Write(headerStream.Buffer.ToArray());
            }
        }

        protected override void DoUpdateHeader()
        {
            if (File != null)
            {
                // Example: after 1000 payload bytes, offset 4 gets 36 + 1000 = 1036 and offset 40
                // gets 1000.
                FileStream.Write32To(4, _HeaderSize - 8 + _DataSize);
                FileStream.Write32To(40, _DataSize);
            }
        }
    }
}
