/*
 * Models the DCEP acknowledgement: its wire form is the single message-type byte, and ParseBytes
 * ignores the buffer and returns a new ack.
 */
namespace VALMEBEX.IceLink.Reliable.Rtc
{
    internal class DcepDataChannelAck : DcepMessage
    {
        public DcepDataChannelAck()
        {
            this.MessageType = DcepMessageType.DataChannelAck;
        }

        public override byte[] GetBytes() { return GetBytes(this); }
        static public byte[] GetBytes(DcepDataChannelAck message)
        {
            return new byte[1] { BitAssistant.CastByte(message.MessageType) };
        }

        static public DcepDataChannelAck ParseBytes(DataBuffer bytes)
        {
            return new DcepDataChannelAck();
        }

    }
}
