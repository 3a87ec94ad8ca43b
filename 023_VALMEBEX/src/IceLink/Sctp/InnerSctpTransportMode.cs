/*
 * Chooses whether the inner SCTP transport delivers every packet or drops INIT chunks.
 */
namespace VALMEBEX.IceLink.Sctp {
	internal enum InnerSctpTransportMode {
		DeliverAllPackets = 1,
		FilterOutINITChunks = 2
	}
}
