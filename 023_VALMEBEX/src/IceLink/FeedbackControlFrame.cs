using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// RTCP feedback control frame. Defined in RFC 4585 6.1.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class FeedbackControlFrame : MediaControlFrame
    {
        /// <summary>
        /// Labels the minimum length in bytes for a valid part of a RTCP FeedbackControlFrame that contains a Payload Header.
        /// </summary>
        public static int FixedPayloadHeaderLength { get { return 8; } }

        /// <summary>
        /// Gets/sets the feedback message type.
        /// </summary>
        public int FeedbackMessageType
        {
            // The feedback message type occupies the low 5 bits of the first header byte.
            get { return Byte1Last5Bits; }
            set { Byte1Last5Bits = value; }
        }

        /// <summary>
        /// Gets/sets the packet sender synchronization source.
        /// </summary>
        public long PacketSenderSynchronizationSource
        {
            // The sender SSRC sits directly after the fixed RTCP header, and the media SSRC 4
            // bytes later.
            get { return DataBuffer.Read32(FixedHeaderLength); }
            set { DataBuffer.Write32(value, FixedHeaderLength); }
        }

        /// <summary>
        /// Gets/sets the media source synchronization source.
        /// </summary>
        public long MediaSourceSynchronizationSource
        {
            get { return DataBuffer.Read32(FixedHeaderLength + 4); }
            set { DataBuffer.Write32(value, FixedHeaderLength + 4); }
        }

        /// <summary>
        /// Gets the byte offset in the bytes of the start of the ReceptionReportFrames if they exist.
        /// </summary>
        public int FeedbackControlInformationOffset
        {
            // Skips the fixed header and the two 4-byte SSRCs, FixedHeaderLength + 8.
            get { return FixedHeaderLength + FixedPayloadHeaderLength; }
        }

        /// <summary>
        /// Gets/sets the feedback control information.
        /// </summary>
        public DataBuffer FeedbackControlInformation
        {
            // Length is the payload minus the 8 bytes of SSRCs.
            get { return DataBuffer.Subset(FeedbackControlInformationOffset, Payload.Length - FixedPayloadHeaderLength); }
            private set { DataBuffer.Write(value, FeedbackControlInformationOffset); }
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeedbackControlFrame"/> class.
        /// </summary>
        /// <param name="feedbackMessageType">The feedback message type.</param>
        /// <param name="payloadType">The payload type.</param>
        public FeedbackControlFrame(int feedbackMessageType, int payloadType)
            : this(feedbackMessageType, payloadType, DataBuffer.Allocate(FixedHeaderLength + FixedPayloadHeaderLength))
        {
            // The payload then holds just the two SSRCs, which are still zero.
            PayloadLengthWithPadding = FixedPayloadHeaderLength;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeedbackControlFrame"/> class.
        /// </summary>
        /// <param name="feedbackMessageType">The feedback message type.</param>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="buffer">A buffer to which the frame is written.</param>
        public FeedbackControlFrame(int feedbackMessageType, int payloadType, DataBuffer buffer)
            : base(buffer)
        {
            // The buffer must fit the fixed header and both SSRCs, or the SSRC accessors would
            // read past its end.
            if (buffer.Length < FixedHeaderLength + FixedPayloadHeaderLength) { throw new Exception("DataBuffer must be at least " + (FixedHeaderLength + FixedPayloadHeaderLength) + " bytes."); }
            FeedbackMessageType = feedbackMessageType;
            PayloadType = payloadType;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeedbackControlFrame"/> class.
        /// </summary>
        /// <param name="feedbackMessageType">The feedback message type.</param>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="senderSynchronizationSource">The packet sender synchronization source.</param>
        /// <param name="mediaSynchronizationSource">The media source source synchronization source.</param>
        public FeedbackControlFrame(int feedbackMessageType, int payloadType, long senderSynchronizationSource, long mediaSynchronizationSource)
            : this(feedbackMessageType, payloadType, DataBuffer.Allocate(FixedHeaderLength + FixedPayloadHeaderLength))
        {
            PacketSenderSynchronizationSource = senderSynchronizationSource;
            MediaSourceSynchronizationSource = mediaSynchronizationSource;
            PayloadLengthWithPadding = FixedPayloadHeaderLength;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FeedbackControlFrame"/> class.
        /// </summary>
        /// <param name="feedbackMessageType">The feedback message type.</param>
        /// <param name="payloadType">The payload type.</param>
        /// <param name="senderSynchronizationSource">The packet sender synchronization source.</param>
        /// <param name="mediaSynchronizationSource">The media source source synchronization source.</param>
        /// <param name="feedbackControlInformation">The feedback control information.</param>
        public FeedbackControlFrame(int feedbackMessageType, int payloadType, long senderSynchronizationSource, long mediaSynchronizationSource, DataBuffer feedbackControlInformation)
            : this(feedbackMessageType, payloadType, DataBuffer.Allocate(FixedHeaderLength + FixedPayloadHeaderLength + feedbackControlInformation.Length))
        {
            PacketSenderSynchronizationSource = senderSynchronizationSource;
            MediaSourceSynchronizationSource = mediaSynchronizationSource;
            // The information is written before the payload length is set, into space allocated
            // for it by the chained constructor.
            FeedbackControlInformation = feedbackControlInformation;
            PayloadLengthWithPadding = FixedPayloadHeaderLength + feedbackControlInformation.Length;
        }
    }
}
