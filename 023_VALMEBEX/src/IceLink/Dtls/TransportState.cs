/*
 * Lifecycle states of a DTLS transport, from New through Connected to Closed or Failed.
 */
namespace VALMEBEX.IceLink.Dtls {
	internal enum TransportState {
		New = 1,

		Connecting = 2,

		Connected = 3,

		Closed = 4,

		Failed = 5
	}
}
