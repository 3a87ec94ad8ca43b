/*
 * Maps the protocol, candidate-type and candidate-pair-state enums to and from the short strings
 * that the stats and info classes use as JSON values. Matching in the FromString direction is
 * exact and case-sensitive, so "UDP" does not match "udp" and falls back to Unknown.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	[ComVisible(true)]
	public class CandidateUtility {
		
		public static string ProtocolTypeToString(ProtocolType protocolType) {
			switch (protocolType) {
				case ProtocolType.Udp:
					return "udp";
				case ProtocolType.Tcp:
					return "tcp";
				case ProtocolType.Tls:
					return "tls";
				// Any other value, including Unknown, becomes "unknown", and
				// ProtocolTypeFromString maps that back to Unknown.
				default:
					return "unknown";
			}
		}
		
		public static ProtocolType ProtocolTypeFromString(string protocolTypeString) {
			switch (protocolTypeString) {
				case "udp":
					return ProtocolType.Udp;
				case "tcp":
					return ProtocolType.Tcp;
				case "tls":
					return ProtocolType.Tls;
				default:
					return ProtocolType.Unknown;
			}
		}

		public static CandidatePairState CandidatePairStateFromString(string stateString) {
			switch (stateString) {
				case "new":
					return CandidatePairState.New;
				case "waiting":
					return CandidatePairState.Waiting;
				case "inProgress":
					return CandidatePairState.InProgress;
				case "succeeded":
					return CandidatePairState.Succeeded;
				case "failed":
					return CandidatePairState.Failed;
				case "closed":
					return CandidatePairState.Closed;
				case "connectivityLost":
					return CandidatePairState.ConnectivityLost;
			}
			// Unlisted strings, null among them, map to New rather than raising an error; a switch
			// on a null string in C# simply matches no case.
			return CandidatePairState.New;
		}
		
		public static string CandidatePairStateToString(CandidatePairState state) {
			switch (state) {
				case CandidatePairState.New:
					return "new";
				case CandidatePairState.Waiting:
					return "waiting";
				case CandidatePairState.InProgress:
					return "inProgress";
				case CandidatePairState.Succeeded:
					return "succeeded";
				case CandidatePairState.Failed:
					return "failed";
				case CandidatePairState.Closed:
					return "closed";
				case CandidatePairState.ConnectivityLost:
					return "connectivityLost";
			}
			// An enum value not listed above gives null instead of a name. CandidatePairInfo can
			// also set State to null when the state is unchanged.
			return null;
		}
		
		public static string TypeToString(CandidateType type) {
			switch (type) {
				case CandidateType.Host:
					return "host";
				case CandidateType.ServerReflexive:
					// These are the short forms srflx, prflx and relay that ICE candidate lines
					// use. TypeFromString accepts the same three strings plus "host".
					return "srflx";
				case CandidateType.Relayed:
					return "relay";
				case CandidateType.PeerReflexive:
					return "prflx";
				default:
					return "unknown";
			}
		}
		
		public static CandidateType TypeFromString(string typeString) {
			switch (typeString) {
				case "host":
					return CandidateType.Host;
				case "srflx":
					return CandidateType.ServerReflexive;
				case "relay":
					return CandidateType.Relayed;
				case "prflx":
					return CandidateType.PeerReflexive;
				default:
					return CandidateType.Unknown;
			}
		}
	}
}
