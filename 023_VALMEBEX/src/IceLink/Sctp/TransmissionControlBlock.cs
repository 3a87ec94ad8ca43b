/*
 * Holds the state of one SCTP association and moves it in and out of state cookies. The first
 * constructor builds the endpoint's long-lived block: stream counts, advertised window and a
 * random cookie key, with every per-association field cleared. The other two constructors build a
 * short-lived block from cookie values. GetNewCookie packs this block's values into a StateCookie,
 * and ImportTcbParameters copies a cookie-built block into the long-lived one.
 * ResetAssociationState clears the per-association fields but keeps the stream counts, the
 * advertised window, the cookie key, State and the extension settings.
 */
using System;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// The association's state (RFC 4960 section 13): tags, TSNs, streams, SACK and retransmission
    /// timing, the negotiated extensions and the secret key that signs state cookies.
    /// </summary>
    internal class TransmissionControlBlock
    {
        public TcbState State { get; set; }

        public long MyVerificationTag { get; set; }
        public long PeerVerificationTag { get; set; }
        public long AdvertisedReceiverWindowCredit { get; set; }
        public long PeerReceiverWindowCredit { get; set; }
        public long NextTsnToSend { get; set; }
        public long GreatestReceivedTsn { get; set; }
        public long GreatestCumulativeTsnReceived { get; set; }

        public Streams OutboundStreams { get; set; }
        public Streams InboundStreams { get; set; }

        public DataBuffer SecretKeyForCookie { get; set; }

        public PartialReliabilitySupportParameters PartialReliabilitySupport { get; set; }
        public AuthenticatedChunksParameters AuthenticatedChunksSupport { get; set; }
        public DynamicAddressReconfigurationSupportParameters DynamicAddressReconfigurationSupport { get; set; }

        public long MaximumStaticCongestionWindow { get; set; }
        public long EarliestAllowedRetransmissionTime { get; set; }
        public long EarliestAllowedSackSendTime { get; set; }
        public int SackCounter { get; set; }
        public SackChunk FreshestReceivedSack { get; set; }
        public bool CookieAckSent { get; set; }
        public bool RemoteLikelyInConnectedState { get; set; }

        public ForwardTsnChunk MostRecentOutgoingForwardTsnChunk { get; set; }
        public ScheduledItem SendForwardTsnScheduledItem { get; set; }
        public int NumberOfDuplicateForwardTsnRequests { get; set; }

        /// <summary>
        /// Starts in ClosedNeverOpened with no association yet; the stream and window values given
        /// here survive every later ResetAssociationState.
        /// </summary>
        public TransmissionControlBlock(int requestedOutboundStreams, int maxIncomingStreams, long advertisedReceiverWindow)
        {
            State = TcbState.ClosedNeverOpened;
            OutboundStreams = new Streams(requestedOutboundStreams);
            InboundStreams = new Streams(maxIncomingStreams);
            AdvertisedReceiverWindowCredit = advertisedReceiverWindow;

            // The key is made once per block from twenty random bytes, and ResetAssociationState
            // leaves it alone, so it lasts across associations of this block.
            var key = new byte[20];
            LockedRandomizer.NextBytes(key);
            SecretKeyForCookie = DataBuffer.Wrap(key);

            // Must come after the streams are created, because the reset reads
            // OutboundStreams.Count and InboundStreams.Count to rebuild them at the same sizes.
            ResetAssociationState();
        }

        /// <summary>
        /// The parameters an INIT ACK puts in its state cookie.
        /// </summary>
        public TransmissionControlBlock(long myVerificationTag, long peerVerificationTag, long peerReceiverWindowCredit, long lastReceivedTsnFromPeer, int outboundStreams, DataBuffer secretKeyForCookie)
        {
            // Only these fields are set here; InboundStreams, State and the extension parameters
            // keep their defaults.
            MyVerificationTag = myVerificationTag;
            PeerVerificationTag = peerVerificationTag;
            PeerReceiverWindowCredit = peerReceiverWindowCredit;
            // Both TSN fields start at the peer's last TSN, so nothing is counted as received
            // beyond the cumulative point yet.
            GreatestReceivedTsn = lastReceivedTsnFromPeer;
            GreatestCumulativeTsnReceived = lastReceivedTsnFromPeer;
            OutboundStreams = new Streams(outboundStreams);
            SecretKeyForCookie = secretKeyForCookie;
        }

        /// <summary>
        /// The parameters a valid COOKIE ECHO brings back.
        /// </summary>
        public TransmissionControlBlock(StateCookie cookie)
            : this(cookie.MyVerificationTag, cookie.PeerVerificationTag, cookie.PeerReceiverWindowCredit, cookie.LastReceivedTsnFromPeer, cookie.NumberOfOutboundStreams, cookie.SecretKey)
        {
            // Of the extensions, only partial reliability is restored; the authenticated-chunks
            // and address-reconfiguration parameters stay null.
            PartialReliabilitySupport = new PartialReliabilitySupportParameters(cookie.PartialReliabilityExtensionSupported);
        }

        /// <summary>
        /// Returns null when the cookie cannot be made.
        /// </summary>
        public StateCookie GetNewCookie()
        {
            // Any exception while building the cookie becomes a null result, so callers must test
            // for null before sending it.
            try
            {
                // A block with no partial-reliability parameters puts false into the cookie.
                bool partialReliability = PartialReliabilitySupport != null && PartialReliabilitySupport.PartialReliabilitySupportedByThisEndpoint;
                // The current scheduler time stamps the cookie at its creation.
                return new StateCookie(MyVerificationTag, PeerVerificationTag, PeerReceiverWindowCredit, GreatestReceivedTsn,
                    OutboundStreams.Count, Scheduler.GetCurrentTime(), SecretKeyForCookie, partialReliability);
            }
            catch (Exception)
            {
                return null;
            }
        }

        /// <summary>
        /// Takes over the association that a cookie describes. The first TSN this side sends is its
        /// own tag, as the INIT ACK announced.
        /// </summary>
        public void ImportTcbParameters(TransmissionControlBlock tcb)
        {
            MyVerificationTag = tcb.MyVerificationTag;
            PeerVerificationTag = tcb.PeerVerificationTag;
            PeerReceiverWindowCredit = tcb.PeerReceiverWindowCredit;
            GreatestReceivedTsn = tcb.GreatestReceivedTsn;
            GreatestCumulativeTsnReceived = tcb.GreatestCumulativeTsnReceived;
            NextTsnToSend = tcb.MyVerificationTag;
            // The stream count can only shrink here. For example, if this block asked for 10 and
            // the cookie says 4, a new Streams(4) replaces it; if the cookie says 16, the existing
            // 10 stay as they are.
            if (tcb.OutboundStreams.Count < OutboundStreams.Count)
            {
                OutboundStreams = new Streams(tcb.OutboundStreams.Count);
            }
            // A cookie without partial-reliability parameters keeps this block's current setting.
            if (tcb.PartialReliabilitySupport != null)
            {
                PartialReliabilitySupport = tcb.PartialReliabilitySupport;
            }
        }

        /// <summary>
        /// Clears what belongs to one association, so a new one can start.
        /// </summary>
        public void ResetAssociationState()
        {
            MyVerificationTag = 0;
            PeerVerificationTag = 0;
            PeerReceiverWindowCredit = 0;
            NextTsnToSend = 0;
            GreatestReceivedTsn = 0;
            GreatestCumulativeTsnReceived = 0;
            // New Streams objects of the same size drop per-stream state but keep the sizes.
            OutboundStreams = new Streams(OutboundStreams.Count);
            InboundStreams = new Streams(InboundStreams.Count);
            // Unset marks that no retransmission or SACK time is pending.
            EarliestAllowedRetransmissionTime = ScheduledItem.Unset;
            EarliestAllowedSackSendTime = ScheduledItem.Unset;
            SackCounter = 0;
            FreshestReceivedSack = null;
            CookieAckSent = false;
            RemoteLikelyInConnectedState = false;
            MostRecentOutgoingForwardTsnChunk = null;
            SendForwardTsnScheduledItem = null;
            NumberOfDuplicateForwardTsnRequests = 0;
        }
    }
}
