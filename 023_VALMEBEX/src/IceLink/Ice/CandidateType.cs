namespace VALMEBEX.IceLink.Ice
{
    internal enum CandidateType
    {
        Host = 1,
        ServerReflexive = 2,
        PeerReflexive = 3,
        Relayed = 4
    }
}
