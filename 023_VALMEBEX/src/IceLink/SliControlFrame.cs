using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A slice loss indication control frame.
    /// </summary>
    [ComVisible(true)]
    public class SliControlFrame : PayloadSpecificControlFrame
    {
        /// <summary>
        /// The registered feedback message type of the SLI control frame.
        /// </summary>
        public static int RegisteredFedbackMessageType { get { return 2; } }

        /// <summary>
        /// Gets the number of slice loss indications.
        /// </summary>
        /// <value>The number of slice loss indications.</value>
        public int SliceLossIndicationsCount { get { return Payload.Length / 4; } }

        /// <summary>
        /// This is never assigned in the code shown, so the property returns null.
        /// </summary>
        private Sli[] _SliceLossIndications;

        /// <summary>
        /// Gets the slice loss indications.
        /// </summary>
        /// <value>The slice loss indications.</value>
        public Sli[] SliceLossIndications { get { return _SliceLossIndications; } }

        /// <summary>
        /// Initializes a new instance of the <see cref="SliControlFrame" /> class.
        /// </summary>
        public SliControlFrame()
            : base(RegisteredFedbackMessageType)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SliControlFrame" /> class using the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
        public SliControlFrame(DataBuffer buffer)
            : base(RegisteredFedbackMessageType, buffer)
        {
            // The feedback message type is written again after the base has parsed the buffer, so
            // it always reads 2.
            FeedbackMessageType = RegisteredFedbackMessageType;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SliControlFrame" /> class using the specified slice loss indication.
        /// </summary>
        /// <param name="sli">The slice loss indication.</param>
        public SliControlFrame(Sli sli)
            : base(RegisteredFedbackMessageType)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SliControlFrame" /> class using the specified slice loss indications.
        /// </summary>
        /// <param name="slis">The slice loss indications.</param>
        public SliControlFrame(Sli[] slis)
            : base(RegisteredFedbackMessageType)
        {
        }
    }
}
