/*
 * Reflexive local candidate that sends through a host base candidate. Assigning the base copies
 * its STUN and application-data dispatch delegates.
 */
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Ice
{
    internal class LocalReflexiveCandidate : Candidate
    {
        Candidate _Base;

        internal Candidate LocalHostBaseCandidate
        {
            get { return _Base; }
            // A null base throws, because its delegates are read.
            set
            {
                _Base = value;
                DispatchApplicationData = value.DispatchApplicationData;
                DispatchStunMessage = value.DispatchStunMessage;
            }
        }

        public LocalReflexiveCandidate(object lockObject, string foundation, ProtocolType protocol, string address, int port, CandidateType type, string relatedAddress, int relatedPort) : base(lockObject, foundation, protocol, address, port, type, relatedAddress, relatedPort) {}
    }
}
