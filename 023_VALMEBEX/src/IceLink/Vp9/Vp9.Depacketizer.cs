namespace VALMEBEX.IceLink.Vp9
{
    /// <summary>
    /// Represents a VP9 RTP depacketizer.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Depacketizer : VideoDepacketizer<Fragment>
    {
        /// <summary>
        /// Nothing in this class ever sets this property, so it keeps its default of false.
        /// </summary>
        public bool SequenceNumberingViolated
        {
            get;
            private set;
        }

        /// <summary>
        /// Label attached to the depacketizer.
        /// </summary>
        public override string Label
        {
            get
            {
                return "VP9 Depacketizer";
            }
        }

        /// <summary>
        /// Create depacketizer.
        /// </summary>
        public Depacketizer() : base((VideoFormat)new Format())
        {
        }

        /// <summary>
        /// Create depacketizer and add input.
        /// </summary>
        /// <param name="input">Video input.</param>
        public Depacketizer(IVideoOutput input) : this()
        {
            AddInput(input);
        }

        protected override Fragment DoCreateFragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            return new Fragment(header, dataBuffer);
        }

        protected override bool IsKeyFrame(DataBuffer inputBuffer)
        {
            // Keyframe detection is left to Utility.IsKeyFrame on the raw payload.
            return Utility.IsKeyFrame(inputBuffer);
        }

        protected override void DoDestroy()
        {
        }
    }
}
