namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A generic negative transport layer feedback control frame.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class GenericNackControlFrame : RtpControlFrame
    {
        /// <summary>
        /// Holds nacks whose buffers are subsets of this frame's DataBuffer, so editing a nack
        /// edits the encoded frame bytes in place.
        /// </summary>
        private GenericNack[] _GenericNacks;

        /// <summary>
        /// The message type registered for this frame.
        /// </summary>
        public static int RegisteredFeedbackMessageType
        {
            get
            {
                return 1;
            }
        }

        /// <summary>
        /// Gets or sets the generic nack, or null if none.
        /// </summary>
		public GenericNack GenericNack
		{
			// Returns only the first nack; frames carrying several nacks need GenericNacks to see
			// the rest.
			get { return Utility.FirstOrDefault<GenericNack>(GenericNacks); }
            // Wraps a single nack in a one-element array so both properties share one backing
            // store.
            private set { GenericNacks = (value == null ? null : new GenericNack[] { value }); }
		}

        /// <summary>
        /// Gets or sets the generic nacks, or null if none.
        /// </summary>
        public GenericNack[] GenericNacks
        {
            get { return _GenericNacks; }
            private set
            {
                if (value == null)
                {
                    _GenericNacks = null;
                    return;
                }
                // Each incoming nack is copied into a slot of this frame's buffer rather than kept
                // by reference, so later changes to the caller's nack do not reach the frame.
                _GenericNacks = new GenericNack[value.Length];
                // Nacks start right after the common header and the feedback payload header; the
                // buffer must already be long enough for value.Length slots or Subset will run
                // past its end.
                var index = MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength;
                var length = GenericNack.FixedPayloadLength;
                for (int i = 0; i < value.Length; i++)
                {
                    var buffer = DataBuffer.Subset(index, length);
                    _GenericNacks[i] = new GenericNack(buffer);
                    buffer.Write(value[i].DataBuffer, 0);
                    index += length;
                }
            }
        }

        /// <summary>
        /// Creates an empty control frame.
        /// </summary>
        public GenericNackControlFrame()
            : base(RegisteredFeedbackMessageType)
        {
        }

        /// <summary>
        /// Loads a control frame from the specified buffer.
        /// </summary>
        /// <param name="buffer">The buffer.</param>
		public GenericNackControlFrame(DataBuffer buffer)
            : base(RegisteredFeedbackMessageType, buffer)
        {
            //validate length
            if (buffer.Length < MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength)
            {
                throw new System.Exception("DataBuffer must be at least " + (MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength) + " bytes for a GenericNackControlFrame.");
            }

            //parse nacks
            var feedbackControlInfo = this.FeedbackControlInformation;
            if (feedbackControlInfo != null)
            {
                var index = this.FeedbackControlInformationOffset;
                var length = GenericNack.FixedPayloadLength;
                // Integer division drops any trailing bytes shorter than one nack, so a partial
                // entry is ignored rather than rejected.
                var count = feedbackControlInfo.Length / length;
                var nacks = new GenericNack[count];
                for (int i = 0; i < count; i++)
                {
                    nacks[i] = new GenericNack(DataBuffer.Subset(index, length));
                    index += length;
                }
                // Assigning through the setter copies each nack into its own slot of DataBuffer,
                // which it already occupies here.
                this.GenericNacks = nacks;
            }
        }

        /// <summary>
        /// Creates a control frame with the specified generic nack.
        /// </summary>
        /// <param name="nack">The generic nack.</param>
        public GenericNackControlFrame(GenericNack nack)
            : this(DataBuffer.Allocate(MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength + GenericNack.FixedPayloadLength))
		{
            // The buffer was sized for exactly one nack by the chained constructor, which parsed
            // an all-empty feedback section first.
            this.GenericNack = nack;
            // Payload length counts the feedback header plus the nacks but not the fixed header,
            // e.g. 3 nacks give FixedPayloadHeaderLength + 3 * FixedPayloadLength.
            base.PayloadLengthWithPadding = FeedbackControlFrame.FixedPayloadHeaderLength + GenericNack.FixedPayloadLength;
		}

        /// <summary>
        /// Creates a control frame with the specified generic nacks.
        /// </summary>
        /// <param name="nacks">The generic nacks.</param>
        public GenericNackControlFrame(GenericNack[] nacks)
            : this(DataBuffer.Allocate(MediaControlFrame.FixedHeaderLength + FeedbackControlFrame.FixedPayloadHeaderLength + nacks.Length * GenericNack.FixedPayloadLength))
        {
            // nacks must not be null; the chained constructor already read nacks.Length to size
            // the buffer.
            this.GenericNacks = nacks;
            base.PayloadLengthWithPadding = FeedbackControlFrame.FixedPayloadHeaderLength + nacks.Length * GenericNack.FixedPayloadLength;
        }
    }

}
