/*
 * Holds a STUN message and two transport addresses; their setters are internal, so only this
 * assembly fills them.
 */
namespace VALMEBEX.IceLink {
    internal class SendResponseCompleteArgs : Dynamic {
        public VALMEBEX.IceLink.Stun.Message Response { get; internal set; }

        public TransportAddress Address { get; internal set; }

        public TransportAddress TurnRelay { get; internal set; }

    }
}
