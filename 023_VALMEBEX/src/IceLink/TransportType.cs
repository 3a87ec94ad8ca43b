/*
 * Identifies a transport layer in the stack, from gatherer to media, plus Unset.
 */
namespace VALMEBEX.IceLink {
	internal enum TransportType {
		Gatherer = 1,

		IceTransport = 2,

		DtlsTransport = 3,

		SctpTransport = 4,

		ReliableDataTransport = 5,

		SrtpTransport = 6,

		Unset = 7,

		MediaTransport = 8
	}
}
