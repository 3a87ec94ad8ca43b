/*
 * ICE candidate kinds, with Unknown as zero, the enum default.
 */
namespace VALMEBEX.IceLink.Ice
{
    internal enum CandidateType
    {
        Unknown = 0,
        Host = 1,
        ServerReflexive = 2,
        PeerReflexive = 3,
        Relayed = 4
    }
}
