using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A sender report control frame.
    /// </summary>
    [ComVisible(true)]
    public class SRControlFrame : ReportControlFrame
    {
        /// <summary>
        /// The payload type for the SR control frame.
        /// </summary>
        public static int RegisteredPayloadType
        {
            // 200 is the RTCP packet type for a sender report.
            get { return 200; }
        }

        /// <summary>
        /// The length of the fixed sender info component of the SR control frame payload.
        /// </summary>
        public static int FixedSenderInfoPayloadLength
        {
            // The fixed sender info is an 8-byte NTP timestamp plus three 4-byte fields: the RTP
            // timestamp, packet count and octet count.
            get { return 20; }
        }

        /// <summary>
        /// The offset in the buffer where the report block begins.
        /// </summary>
        public static int ReportBlockOffset
        {
            // Report blocks start right after the common header, the payload header and the sender
            // info. Any report block offsets depend on this sum.
            get { return MediaControlFrame.FixedHeaderLength + ReportControlFrame.FixedPayloadHeaderLength + FixedSenderInfoPayloadLength; }
        }

        /// <summary>
        /// The NTP timestamp component.
        /// </summary>
        public long NtpTimestamp
        {
            get
            {
                // The offsets below count from the start of the frame buffer. They assume the
                // header and SSRC fill the first 8 bytes, so the sender info sits at 8 through 27.
                return DataBuffer.Read64(8);
            }
            set
            {
                DataBuffer.Write64(value, 8);
            }
        }

        /// <summary>
        /// The RTP timestamp component. Please note that this is equal to the clock rate times the system timestamp.
        /// </summary>
        public long RtpTimestamp
        {
            get
            {
                // This is a 32-bit field stored in a long, so values are expected to lie in the
                // unsigned 32-bit range.
                return DataBuffer.Read32(16);
            }
            set
            {
                DataBuffer.Write32(value, 16);
            }
        }

        /// <summary>
        /// The sender's packet count component.
        /// </summary>
        public long PacketCount
        {
            get
            {
                return DataBuffer.Read32(20);
            }
            set
            {
                DataBuffer.Write32(value, 20);
            }
        }

        /// <summary>
        /// The sender's octet count component.
        /// </summary>
        public long OctetCount
        {
            get
            {
                return DataBuffer.Read32(24);
            }
            set
            {
                DataBuffer.Write32(value, 24);
            }
        }

        /// <summary>
        /// Default constructor. Report block needs to be set manually.
        /// </summary>
        public SRControlFrame()
            : base(RegisteredPayloadType, ReportBlockOffset, DataBuffer.Allocate(ReportBlockOffset))
        {
        }

        /// <summary>
        /// Initializes from an existing buffer.
        /// </summary>
        /// <param name="buffer">The buffer to initialize from.</param>
        public SRControlFrame(DataBuffer buffer)
            : base(RegisteredPayloadType, ReportBlockOffset, buffer)
        {
        }

        /// <summary>
        /// Initializes from a report block.
        /// </summary>
        /// <param name="reportBlock">The report block to initialize with.</param>
        public SRControlFrame(ReportBlock reportBlock)
            : base(RegisteredPayloadType, reportBlock, ReportBlockOffset)
        {
        }

        /// <summary>
        /// Initializes from report blocks.
        /// </summary>
        /// <param name="reportBlocks">The report blocks each with length Constants.ReportBlockLength.</param>
        public SRControlFrame(ReportBlock[] reportBlocks)
            : base(RegisteredPayloadType, reportBlocks, ReportBlockOffset)
        {
        }

        /// <summary>
        /// Initializes from values.
        /// </summary>
        /// <param name="synchronizationSource">The sender's SSRC identifier.</param>
        /// <param name="ntpTimestamp">The NTP timestamp.</param>
        /// <param name="rtpTimestamp">The RTP timestamp.</param>
        /// <param name="packetCount">The sender's packet count.</param>
        /// <param name="octetCount">The sender's octet count.</param>
        public SRControlFrame(long synchronizationSource, long ntpTimestamp, long rtpTimestamp, long packetCount, long octetCount)
            : this()
        {
            // SSRC and the sender fields are written after this() has allocated the buffer. The
            // setters write into DataBuffer, so the order cannot be reversed.
            SynchronizationSource = synchronizationSource;
            NtpTimestamp = ntpTimestamp;
            RtpTimestamp = rtpTimestamp;
            PacketCount = packetCount;
            OctetCount = octetCount;
        }

        /// <summary>
        /// Initializes from values.
        /// </summary>
        /// <param name="synchronizationSource">The sender's SSRC identifier.</param>
        /// <param name="ntpTimestamp">The NTP timestamp.</param>
        /// <param name="rtpTimestamp">The RTP timestamp.</param>
        /// <param name="packetCount">The sender's packet count.</param>
        /// <param name="octetCount">The sender's octet count.</param>
        /// <param name="reportBlock">The report block to initialize with.</param>
        public SRControlFrame(long synchronizationSource, long ntpTimestamp, long rtpTimestamp, long packetCount, long octetCount, ReportBlock reportBlock)
            : this(reportBlock)
        {
            // The base constructor built a buffer that already includes the report block, and the
            // sender fields are written into it here.
            SynchronizationSource = synchronizationSource;
            NtpTimestamp = ntpTimestamp;
            RtpTimestamp = rtpTimestamp;
            PacketCount = packetCount;
            OctetCount = octetCount;
        }

        /// <summary>
        /// Initializes from values.
        /// </summary>
        /// <param name="synchronizationSource">The sender's SSRC identifier.</param>
        /// <param name="ntpTimestamp">The NTP timestamp.</param>
        /// <param name="rtpTimestamp">The RTP timestamp.</param>
        /// <param name="packetCount">The sender's packet count.</param>
        /// <param name="octetCount">The sender's octet count.</param>
        /// <param name="reportBlocks">The report blocks each with length Constants.ReportBlockLength.</param>
        public SRControlFrame(long synchronizationSource, long ntpTimestamp, long rtpTimestamp, long packetCount, long octetCount, ReportBlock[] reportBlocks)
            : this(reportBlocks)
        {
            SynchronizationSource = synchronizationSource;
            NtpTimestamp = ntpTimestamp;
            RtpTimestamp = rtpTimestamp;
            PacketCount = packetCount;
            OctetCount = octetCount;
        }
    }
}
