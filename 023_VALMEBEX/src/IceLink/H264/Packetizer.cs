/*
 * Turns encoded H.264 frames into RTP-sized payloads for the base VideoPacketizer. DoProcessFrame
 * removes access unit delimiters, and Packet.Packetize splits the stream using the mode that
 * Initialize read from OutputFormat. The pieces are wrapped in a PacketizedVideoBuffer and added
 * to the frame before it is raised. A frame that cannot be packetized is dropped without being
 * raised.
 */
using System;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Packetizer : VideoPacketizer
    {
        public override string Label { get { return "H.264 Packetizer"; } }

        public int PacketizationMode { get; private set; }

        public Packetizer()
            : base(new Format(H264.ProfileLevelId.Default, H264.PacketizationMode.Default))
        {
            Initialize();
        }

        public Packetizer(int packetizationMode)
            : base(new Format(H264.ProfileLevelId.Default, packetizationMode))
        {
            Initialize();
        }

        public Packetizer(string profile, string level, int packetizationMode)
            : base(new Format(profile, level, packetizationMode))
        {
            Initialize();
        }

        public Packetizer(ProfileLevelId profileLevelId, int packetizationMode)
            : base(new Format(profileLevelId, packetizationMode))
        {
            Initialize();
        }

        public Packetizer(IVideoOutput input)
            : base(input)
        {
            Initialize();
        }

        /// <summary>
        /// Reads the mode back from OutputFormat after the base constructor has set it; a missing
        /// or non-numeric value becomes SingleNal.
        /// </summary>
        private void Initialize()
        {
            int packetizationMode = 0;
            if (!ParseAssistant.TryParseIntegerValue(OutputFormat.PacketizationMode, out packetizationMode))
            {
                packetizationMode = H264.PacketizationMode.SingleNal;
            }
            PacketizationMode = packetizationMode;
        }

        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            var h264 = Packetize(H264.Utility.TrimAud(inputBuffer.DataBuffer), inputBuffer.Width, inputBuffer.Height);
            if (h264 != null)
            {
                frame.AddBuffer(h264);
                RaiseFrame(frame);
            }
        }

        public static int MaxPacketSize { get { return 1050; } }

        /// <summary>
        /// Each packet's payload is built here through its lazy Buffer getter, and packet i is
        /// paired with header i.
        /// </summary>
        private VideoBuffer Packetize(DataBuffer encodedBuffer, int width, int height)
        {
            var packets = Packet.Packetize(encodedBuffer, PacketizationMode);
            if (packets == null)
            {
                return null;
            }
            var packetizedData = new DataBuffer[packets.Length];
            var packetizedHeaders = new RtpPacketHeader[packets.Length];
            for (int i = 0; i < packets.Length; i++)
            {
                packetizedData[i] = packets[i].Buffer;
                // Only the frame's last packet carries the RTP marker, so in a frame split into
                // three payloads only index 2 is marked.
                packetizedHeaders[i] = new RtpPacketHeader()
                {
                    Marker = ((i == (packets.Length - 1)))
                };
            }
            return new PacketizedVideoBuffer(width, height, packetizedData, OutputFormat, packetizedHeaders);
        }


        protected override void DoDestroy()
        {
        }
    }
}
