/*
 * Lifecycle states of an SCTP control block; the numeric values are not contiguous.
 */
namespace VALMEBEX.IceLink.Sctp {
	internal enum TcbState {
		CookieWait = 2,

		CookieEchoed = 3,

		Established = 4,

		ClosedNeverOpened = 9,

		Closed = 10,

		Failed = 11,

		Closing = 12,

		Failing = 13
	}
}
