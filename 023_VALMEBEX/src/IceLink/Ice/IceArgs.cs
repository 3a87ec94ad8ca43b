using System;

namespace VALMEBEX.IceLink.Ice
{
    /// <summary>
    /// State of one outgoing STUN message: the message, where it goes, and the callbacks of its
    /// transaction.
    /// </summary>
    internal class SendMessageArgs
    {
        public Stun.Message Message { get; set; }

        public TransportAddress Address { get; set; }

        /// <summary>
        /// The TURN server the message is relayed through, or null when it is sent directly.
        /// </summary>
        public TransportAddress TurnRelay { get; set; }

        public string RelayPassword { get; set; }

        public CandidatePair CandidatePair { get; set; }

        public string CandidatePairId { get; set; }

        public Action1<SendRequestSuccessArgs> OnResponse { get; set; }

        public Action1<SendRequestFailureArgs> OnFailure { get; set; }

        public bool Cancelled { get; set; }

        public bool RaiseServerReflexiveCandidates { get; set; }

        /// <summary>
        /// Scheduler time at which the message was last sent.
        /// </summary>
        public long DispatchTimestamp { get; set; }

        public SendMessageArgs(Stun.Message message, TransportAddress address)
        {
            Message = message;
            Address = address;
            RaiseServerReflexiveCandidates = true;
        }

        public void CancelTransaction()
        {
            Cancelled = true;
        }
    }

    /// <summary>
    /// A response that matched an outstanding transaction.
    /// </summary>
    internal class SendRequestSuccessArgs
    {
        public Stun.Message Response { get; set; }

        public TransportAddress RemoteAddress { get; set; }

        public bool Relayed { get; set; }

        /// <summary>
        /// The scheduled item of the request, or null for a request that was sent once.
        /// </summary>
        public ScheduledItem Item { get; set; }

        public long RequestDispatchTimestamp { get; set; }
    }

    /// <summary>
    /// A request that could not be sent.
    /// </summary>
    internal class SendRequestFailureArgs
    {
        public Error Error { get; set; }

        public TransportAddress Address { get; set; }

        public TransportAddress TurnRelay { get; set; }

        public string CandidatePairId { get; set; }
    }
}
