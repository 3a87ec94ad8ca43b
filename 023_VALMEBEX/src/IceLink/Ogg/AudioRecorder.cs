/*
 * Writes a single-stream Ogg audio file from Opus, PCMU, PCMA or PCM buffers, wrapping each
 * incoming buffer whole as one page. The constructor picks the codec from the input format and
 * throws for anything else. DoWriteHeader writes two header pages: Opus identification and tags,
 * or a PCM header and vendor comment. DoWrite writes each audio buffer after advancing a running
 * granule position by that buffer's sample count. Every page goes through WritePage, which stamps
 * a running page number and a fixed stream serial, so pages are numbered in the order written.
 */
using System;
using System.Linq;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Ogg
{
    /// <summary>
    /// An Ogg audio recorder.
    /// </summary>
    [ComVisible(true)]
    public class AudioRecorder : VALMEBEX.IceLink.AudioRecorder
    {
        private AudioFormat _InputFormat;
        /// <summary>
        /// Next Ogg page sequence number; starts at 0.
        /// </summary>
        private int SequenceNumber;
        /// <summary>
        /// Counts samples at 48 kHz for Opus and at the input rate otherwise; Page writes it as a
        /// 64-bit field.
        /// </summary>
        private int AbsoluteGranulePosition;
        private int StreamSerialNumber;
        /// <summary>
        /// The constructor sets one of these four flags, and DoWrite and DoWriteHeader branch on
        /// them.
        /// </summary>
        private bool _IsOpus;
        private bool _IsPcmu;
        private bool _IsPcma;
        private bool _IsPcm;

        /// <summary>
        /// Gets or sets the vendor.
        /// </summary>
        /// <value>
        /// The vendor.
        /// </value>
        public string Vendor
        {
            get { return _Vendor; }
            set { _Vendor = value; }
        }
        private string _Vendor = "Example Audio";

        /// <summary>
        /// Gets or sets the title.
        /// </summary>
        /// <value>
        /// The title.
        /// </value>
        public string Title
        {
            get { return _Title; }
            set { _Title = value; }
        }
        private string _Title = "IceLink WebRTC Audio Stream";

        /// <summary>
        /// Gets or sets the artist.
        /// </summary>
        /// <value>
        /// The artist.
        /// </value>
        public string Artist
        {
            get { return _Artist; }
            set { _Artist = value; }
        }
        private string _Artist = "Example Audio";

        /// <summary>
        /// Indexed by the five-bit configuration from the first Opus byte; DoWrite multiplies by
        /// ClockRate over 1000, so values act as milliseconds.
        /// </summary>
        private double[] OpusFrameSizes = new double[] { 10, 20, 40, 60, 10, 20, 40, 60, 10, 20, 40, 60, 10, 20, 10, 20, 2.5, 5, 10, 20, 2.5, 5, 10, 20, 2.5, 5, 10, 20, 2.5, 5, 10, 20 };

        /// <summary>
        /// Initializes a new instance of the <see cref="AudioRecorder" /> class.
        /// </summary>
        /// <param name="path">The path.</param>
        /// <param name="inputFormat">The input format.</param>
        public AudioRecorder(string path, AudioFormat inputFormat)
            : base(path)
        {
            _InputFormat = inputFormat;

            // Checked in this order, so a format reporting more than one codec takes the first
            // match.
            if (inputFormat.IsOpus)
            {
                _IsOpus = true;
            }
            else if (inputFormat.IsPcmu)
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
                throw new Exception(string.Format("Ogg audio recorder does not support the '{0}' codec.", inputFormat.Name));
            }

            StreamSerialNumber = 1;
        }

        /// <summary>
        /// The callback invoked when an audio buffer is written to the recorder.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        /// <param name="presentationTimestamp">The presentation timestamp.</param>
        protected override bool DoWrite(AudioBuffer buffer, long presentationTimestamp)
        {
            var dataBuffer = buffer.DataBuffer;
            
            if (_IsOpus)
            {
                // The top five bits give the OpusFrameSizes index and the low two bits the
                // frame-count code.
                var first8 = dataBuffer.Read8(0);
                var opusConfig = (first8 & 0xF8) >> 3;
                var selection = first8 & 0x3;
                
                var frameSize = this.OpusFrameSizes[opusConfig];
                var numFrames = 0;

                // Codes 0, 1 and 2 give one, two and two frames; code 3 takes the low six bits of
                // the second byte, and a one-byte packet leaves the count at 0.
                if (selection == 0)
                {
                    numFrames = 1;
                }
                else if (selection == 1)
                {
                    numFrames = 2;
                }
                else if (selection == 2)
                {
                    numFrames = 2;
                }
                else if (selection == 3) // 3 is a special case
                {
                    if (dataBuffer.Length > 1)
                    {
                        numFrames = dataBuffer.Read8(1) & 0x3F;
                    }
                }

                // Example: ClockRate 16000, 20 ms, one frame gives 320 samples, then 320 times
                // 48000 over 16000 is 960. The integer cast truncates before rescaling.
                var packetSamples48k = (int)((_InputFormat.ClockRate * frameSize * numFrames) / 1000) * 48000 / _InputFormat.ClockRate;

                AbsoluteGranulePosition += packetSamples48k; // This should be sent as sample count at 48Khz
            }
            else if (_IsPcm)
            {
                // Two bytes per sample per channel: 1920 bytes of stereo gives 480.
                int sampleCount = dataBuffer.Length / (_InputFormat.ChannelCount * 2);
                AbsoluteGranulePosition += sampleCount;                
            }
            else
            {
                // One byte per sample per channel, so this equals length over channels; 160 bytes
                // mono gives 160.
                int sampleCount = dataBuffer.Length*2 / (_InputFormat.ChannelCount * 2);
                AbsoluteGranulePosition += sampleCount;                
            }

            // One page per buffer; Page.GetBytes throws when the payload needs more than 255
            // segments.
            this.WritePage(new Page() { Payload = dataBuffer.ToArray(), AbsoluteGranulePosition = AbsoluteGranulePosition });
            return true;
        }

        /// <summary>
        /// Writes the Opus identification and comment header pages.
        /// </summary>
        private void WriteStreamHeaderOpus()
        {
            // 19 is the sum of the fields below: 8, 1, 1, 2, 4, 2, 1.
            var buffer = new DataBufferStream(19, true);
            buffer.WriteBytes(Encoding.UTF8.GetBytes("OpusHead")); // magic signature
            buffer.Write8(1); // version
            buffer.Write8(_InputFormat.ChannelCount); // channel count
            buffer.Write16(0); // wOpusPreskip
            buffer.Write32(_InputFormat.ClockRate); // hz in original input sample rate
            buffer.Write16(0); // ignore output
            buffer.Write8(0); // mapping family
            // Only the first header page is flagged BeginningOfStream; both header pages use
            // granule 0.
            this.WritePage(new Page() { AbsoluteGranulePosition = 0, BeginningOfStream = true, Payload = buffer.Buffer.ToArray() });

            var vendorBytes = Encoding.UTF8.GetBytes(this.Vendor);
            var comments = new string[] { "title=" + this.Title, "artist=" + this.Artist };

            // 16 is the 8-byte signature plus the 4-byte vendor length and 4-byte comment count;
            // each comment adds a 4-byte length and its UTF-8 bytes.
            var bufferSize = 16 + vendorBytes.Length;
            foreach (var comment in comments)
            {
                bufferSize += 4 + Encoding.UTF8.GetByteCount(comment);
            }

            buffer = new DataBufferStream(bufferSize, true);
            buffer.WriteBytes(Encoding.UTF8.GetBytes("OpusTags")); // magic signature
            buffer.Write32(vendorBytes.Length);
            buffer.WriteBytes(vendorBytes); // vendor string
            buffer.Write32(comments.Length); // number of comments
            foreach (var comment in comments)
            {
                buffer.Write32(Encoding.UTF8.GetByteCount(comment));
                buffer.WriteBytes(Encoding.UTF8.GetBytes(comment));
            }
            this.WritePage(new Page() { AbsoluteGranulePosition = 0, Payload = buffer.Buffer.ToArray() });
        }

        private void WriteStreamHeaderPcm(long pcmFormat)
        {
            // 28 is 8 + 2 + 2 + 4 + 4 + 1 + 1 + 2 + 4, matching the writes below.
            var buffer = new DataBufferStream(28, false);
            buffer.WriteBytes(Encoding.UTF8.GetBytes("PCM     ")); // magic signature
            buffer.Write16(0); // version
            buffer.Write16(0); // version

            // DoWriteHeader passes 2 or 3 for PCM by LittleEndian, 16 for PCMU and 17 for PCMA.
            buffer.Write32(pcmFormat); // PCM dev version
            buffer.Write32(_InputFormat.ClockRate); // hz in original input sample rate
            buffer.Write8(0); // version
            buffer.Write8(_InputFormat.ChannelCount); // channel count
            buffer.Write16(0); // non packetized (?)

            buffer.Write32(0); // max packet size
            this.WritePage(new Page() { AbsoluteGranulePosition = 0, BeginningOfStream = true, Payload = buffer.Buffer.ToArray() });

            var vendorBytes = Encoding.UTF8.GetBytes(this.Vendor);
            // 8 covers the vendor length field and the trailing zero count.
            buffer = new DataBufferStream(8 + vendorBytes.Length, false);
            buffer.Write32(vendorBytes.Length);
            buffer.WriteBytes(vendorBytes); // vendor string
            buffer.Write32(0);

            this.WritePage(new Page() { AbsoluteGranulePosition = 0, Payload = buffer.Buffer.ToArray() });
        }

        private void WritePage(Page page)
        {
            page.SequenceNumber = SequenceNumber;
            page.StreamSerialNumber = StreamSerialNumber;

            // The counter advances even when File is null, so numbering follows calls rather than
            // bytes written.
            SequenceNumber++;

            if (File != null)
            {
                FileStream.Write(page.GetBytes());
            }
        }

        protected override void DoWriteHeader()
        {
            if (_IsOpus)
            {
                this.WriteStreamHeaderOpus();
            }
            else if (_IsPcm)
            {
                if (_InputFormat.LittleEndian)
                {
                    WriteStreamHeaderPcm(2);
                }
                else
                {
                    WriteStreamHeaderPcm(3);
                }
            }
            else if (_IsPcmu)
            {
                WriteStreamHeaderPcm(16);
            }
            else if (_IsPcma)
            {
                WriteStreamHeaderPcm(17);
            }
        }

        /// <summary>
        /// Header pages are not revised after writing.
        /// </summary>
        protected override void DoUpdateHeader()
        {
        }
    }
}
