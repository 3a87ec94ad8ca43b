using System.Collections.Generic;
using System.Linq;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Returns the results of an ICE server test.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class IceServerTestResult
	{
        /// <summary>
        /// All received candidates.
        /// </summary>
        public Candidate[] Candidates
        {
            get;
            private set;
        }

        /// <summary>
        /// Creates a new test result.
        /// </summary>
        public IceServerTestResult(Candidate[] candidates)
        {
            // Stored as given; the type filters below iterate it, so a null array makes them
            // throw.
            Candidates = candidates;
        }

        /// <summary>
        /// Candidates with a host candidate type.
        /// </summary>
        public Candidate[] HostCandidates
        {
            get
            {
                return GetCandidates(VALMEBEX.IceLink.Sdp.Ice.CandidateType.Host);
            }
        }

        /// <summary>
        /// Candidates with a peer reflexive candidate type.
        /// </summary>
        public Candidate[] PeerReflexiveCandidates
        {
            get
            {
                return GetCandidates(VALMEBEX.IceLink.Sdp.Ice.CandidateType.PeerReflexive);
            }
        }

        /// <summary>
        /// Candidates with a server reflexive candidate type.
        /// </summary>
        public Candidate[] ServerReflexiveCandidates
        {
            get
            {
                return GetCandidates(VALMEBEX.IceLink.Sdp.Ice.CandidateType.ServerReflexive);
            }
        }

        /// <summary>
        /// Candidates with a relayed candidate type.
        /// </summary>
        public Candidate[] RelayedCandidates
        {
            get
            {
                return GetCandidates(VALMEBEX.IceLink.Sdp.Ice.CandidateType.Relayed);
            }
        }

		/// <summary>
		/// Matches by exact string comparison on the SDP candidate type and keeps the original
		/// order.
		/// </summary>
		private Candidate[] GetCandidates(string candidateType)
        {
            var candidates = new List<Candidate>();
            foreach (var candidate in Candidates)
            {
                if (candidate.SdpCandidateAttribute.CandidateType == candidateType)
                {
                    candidates.Add(candidate);
                }
            }
            return candidates.ToArray();
        }

        /// <summary>
        /// Server addresses to use for playing an ICE connectivity round without server reflexive candidates.
        /// </summary>
        /// <param name="port">The port number to use.</param>
        public ServerAddress[] GetServerAddresses(int port)
        {
            return GetServerAddresses(port, null);
        }

        /// <summary>
        /// Server addresses to use for playing an ICE connectivity round without server reflexive candidates.
        /// </summary>
        /// <param name="port">The port number to use.</param>
        /// <param name="publicIPAddress">An IPv4 address to use when there are no server reflexive candidates.</param>
        public ServerAddress[] GetServerAddresses(int port, string publicIPAddress)
        {
			var serverAddresses = new List<ServerAddress>();
            var serverReflectiveCandidates = this.ServerReflexiveCandidates;
            var hostCandidates = this.HostCandidates;
            // Server reflexive candidates win: each is paired as private related address to public
            // mapped address.
            if (serverReflectiveCandidates.Length > 0)
            {
                foreach (var candidate in serverReflectiveCandidates)
                {
                    var attribute = candidate.SdpCandidateAttribute;
                    serverAddresses.Add(new ServerAddress(attribute.RelatedAddress, port, attribute.ConnectionAddress));
                }
            }
            else if (!string.IsNullOrEmpty(publicIPAddress))
            {
                foreach (var candidate in hostCandidates)
                {
                    var attribute = candidate.SdpCandidateAttribute;
                    serverAddresses.Add(new ServerAddress(attribute.ConnectionAddress, port, publicIPAddress));
                }
            }
            else
            {
                // Last resort: keep only host addresses that are already publicly routable and map
                // each to itself. The result may be empty.
                foreach (var candidate in hostCandidates)
                {
                    var connectionAddress = candidate.SdpCandidateAttribute.ConnectionAddress;
                    if (!TransportAddress.IsPrivate(connectionAddress)
                        && !TransportAddress.IsReserved(connectionAddress)
                        && !TransportAddress.IsLinkLocal(connectionAddress)
                        && !TransportAddress.IsLoopback(connectionAddress))
                    {
                        serverAddresses.Add(new ServerAddress(connectionAddress, port, connectionAddress));
                    }
                }
            }
            return serverAddresses.ToArray();
		}
	}
}
