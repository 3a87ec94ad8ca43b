using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// A video depacketizer for Vp8 streams.
    /// </summary>
    [ComVisible(true)]
    public class Depacketizer : VideoDepacketizer<Fragment>
    {
        #region Properties

        /// <summary>
        /// Gets the label.
        /// </summary>
        /// <value>The label.</value>
        public override string Label
        {
            get
            {
                return "VP8 Depacketizer";
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates an instance of the Depacketizer class.
        /// </summary>
        public Depacketizer() :
            base(new Format())
        {
        }

        /// <summary>
        /// Creates an instance of the Depacketizer class.
        /// </summary>
        /// <param name="input">An input.</param>
        public Depacketizer(IVideoOutput input)
            : this()
        {
            //add input
            AddInput(input);
        }

        #endregion

        #region Methods

        /// <summary>
        /// Creates the fragment.
        /// </summary>
        /// <param name="header">The header.</param>
        /// <param name="dataBuffer">The data buffer.</param>
        /// <returns></returns>
        protected override Fragment DoCreateFragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            return new Fragment(header, dataBuffer);
        }

        /// <summary>
        /// Determines whether the specified input buffer is key frame.
        /// </summary>
        /// <param name="inputBuffer">The input buffer.</param>
        /// <returns></returns>
        protected override bool IsKeyFrame(DataBuffer inputBuffer)
        {
            // The key frame check reads the VP8 bitstream signature from the buffer it is given.
            return Utility.IsKeyFrame(inputBuffer);
        }

        #endregion

        #region Teardown

        /// <summary>
        /// Does the destroy.
        /// </summary>
        protected override void DoDestroy()
        {
        }

        #endregion
    }
}
