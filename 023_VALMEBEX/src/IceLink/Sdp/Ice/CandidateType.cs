namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A list of well-known ICE candidate types.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public static class CandidateType
    {
        /// <summary>
        /// The host ICE candidate type.
        /// </summary>
        public static string Host
        {
            get
            {
                return "host";
            }
        }

        /// <summary>
        /// The server-reflexive ICE candidate type.
        /// </summary>
        public static string ServerReflexive
        {
            get
            {
                return "srflx";
            }
        }

        /// <summary>
        /// The peer-reflexive ICE candidate type.
        /// </summary>
        public static string PeerReflexive
        {
            get
            {
                return "prflx";
            }
        }

        /// <summary>
        /// The relayed ICE candidate type.
        /// </summary>
        public static string Relayed
        {
            get
            {
                return "relay";
            }
        }
    }
}
