/*
 * Codes for data-channel reliability modes and the WebRTC SCTP payload protocol identifiers.
 */
namespace VALMEBEX.IceLink.Reliable
{
    internal enum ReliableChannelType
    {
        DataChannelReliable = 1,
        DataChannelReliableUnordered = 2,
        DataChannelPartialReliableREXMIT = 3,
        DataChannelPartialReliableREXMITUnordered = 4,
        DataChannelPartialReliableTimed = 5,
        DataChannelPartialReliableTimedUnordered = 6,
    }

    /// <summary>
    /// These match the standard WebRTC SCTP payload identifiers for DCEP, string, binary and empty
    /// messages.
    /// </summary>
    internal enum SctpRtcPayloadProtocolIdentifier
    {
        WebRtcDcep = 50,
        WebRtcString = 51,
        WebRtcBinary = 53,
        WebRtcEmptyString = 56,
        WebRtcEmptyBinary = 57
    }
}
