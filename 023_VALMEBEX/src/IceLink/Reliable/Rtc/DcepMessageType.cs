/*
 * Type codes written as the first byte of every DCEP message.
 */
namespace VALMEBEX.IceLink.Reliable.Rtc
{
    internal class DcepMessageType
    {
        public const int DataChannelOpen = 0x03;
        public const int DataChannelAck = 0x02;
    }
}
