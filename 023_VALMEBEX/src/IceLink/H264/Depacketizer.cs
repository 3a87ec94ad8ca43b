/*
 * Turns incoming H.264 RTP payloads back into video fragments for the base VideoDepacketizer,
 * which drives the work through DoCreateFragment and IsKeyFrame. Every constructor builds or takes
 * an input format and then runs Initialize, which reads the packetization mode back out of that
 * format. Each payload has its access unit delimiters removed by H264.Utility.TrimAud before
 * Fragment parses it.
 */
namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Depacketizer : VideoDepacketizer<Fragment>
    {
        public override string Label { get { return "H.264 Depacketizer"; } }

        public int PacketizationMode { get; private set; }

        public Depacketizer()
            : base(new Format(H264.ProfileLevelId.Default, H264.PacketizationMode.Default))
        {
            Initialize();
        }

        public Depacketizer(int packetizationMode)
            : base(new Format(H264.ProfileLevelId.Default, packetizationMode))
        {
            Initialize();
        }

        public Depacketizer(string profile, string level, int packetizationMode)
            : base(new Format(profile, level, packetizationMode))
        {
            Initialize();
        }

        public Depacketizer(ProfileLevelId profileLevelId, int packetizationMode)
            : base(new Format(profileLevelId, packetizationMode))
        {
            Initialize();
        }

        public Depacketizer(IVideoOutput input)
            : base(input)
        {
            Initialize();
        }

        /// <summary>
        /// Runs after the base constructor has set InputFormat. If its PacketizationMode string
        /// does not parse as an integer, SingleNal (0) is used, so a format without the parameter
        /// is treated as mode 0 rather than as the Default of 1.
        /// </summary>
        private void Initialize()
        {
            int packetizationMode = 0;
            if (!ParseAssistant.TryParseIntegerValue(InputFormat.PacketizationMode, out packetizationMode))
            {
                packetizationMode = H264.PacketizationMode.SingleNal;
            }
            PacketizationMode = packetizationMode;
        }

        protected override Fragment DoCreateFragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            return new Fragment(header, H264.Utility.TrimAud(dataBuffer));
        }

        protected override bool IsKeyFrame(DataBuffer inputBuffer)
        {
            return H264.Utility.IsKeyFrame(inputBuffer);
        }

        protected override void DoDestroy()
        {
        }
    }
}
