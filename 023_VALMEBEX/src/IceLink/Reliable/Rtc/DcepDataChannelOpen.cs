using System;
using System.Linq;

namespace VALMEBEX.IceLink.Reliable.Rtc
{
    internal class DcepDataChannelOpen : DcepMessage
    {
        /// <summary>
        /// Gets a sub-protocol for the data connection, as defined in W3C-RTCWEB.
        /// </summary>
        public string SubProtocol { get; private set; }

        /// <summary>
        /// In-order or unordered and reliable/limited retransmit mode.
        /// </summary>
        public ChannelType ChannelType { get; private set; }

        /// <summary>
        /// Reliability parameterspecify the number of retransmits/lifetime required before giving up.
        /// </summary>
        /// <remarks>
        /// Value Ignored for unreliable connections(SHOULD be zero)
        /// </remarks>
        public long ReliabilityParameter { get; private set; }

        /// <summary>
        /// The name of the datachannel.
        /// </summary>
        public string Label { get; private set; }

        /// <summary>
        /// The priority of the data channel.
        /// </summary>
        public int ChannelPriority { get; private set; }

        public override byte[] GetBytes() { return GetBytes(this); }
        static public byte[] GetBytes(DcepDataChannelOpen message)
        {
            // Wire layout is type, channel type, 16-bit priority, 32-bit reliability, 16-bit label
            // length, 16-bit subprotocol length, then label and subprotocol as UTF-8, with a
            // 12-byte header.
            var byteStr = new ByteCollection();
            byteStr.Add(BitAssistant.CastByte(message.MessageType));
            byteStr.Add(BitAssistant.CastByte(DcepMessage.GetByteFromChannelType(message.ChannelType)));
            byteStr.AddRange(Binary.ToBytes16(message.ChannelPriority, false));
            byteStr.AddRange(Binary.ToBytes32(message.ReliabilityParameter, false));
            byte[] channelLabelBytes = System.Text.Encoding.UTF8.GetBytes(message.Label);
            // A null subprotocol is not allowed here; GetBytes throws on it.
            byte[] subprotocolBytes = System.Text.Encoding.UTF8.GetBytes(message.SubProtocol);
            byteStr.AddRange(Binary.ToBytes16(channelLabelBytes.Length, false));
            byteStr.AddRange(Binary.ToBytes16(subprotocolBytes.Length, false));
            byteStr.AddRange(channelLabelBytes);
            byteStr.AddRange(subprotocolBytes);
            return byteStr.ToArray();
        }

        static public DcepDataChannelOpen ParseBytes(DataBuffer buffer)
        {
            try
            {
                ChannelType channelType = DcepMessage.ParseChannelTypeByte(buffer.Read8(1));
                // Priority and reliability at offsets 2 to 7 are skipped; parsed messages always
                // take the constructor defaults.
                int channelLabelLength = buffer.Read16(8);
                int subprotocolLabelLength = buffer.Read16(10);
                string channelLabel = buffer.ReadUtf8String(12, channelLabelLength);
                string subprotocol = buffer.ReadUtf8String(12 + channelLabelLength, subprotocolLabelLength);
                return new DcepDataChannelOpen(channelType, channelLabel, subprotocol);
            }
            catch (Exception)
            {
                // swallow exception, not a valid open message
            }
            return null;
        }

        public DcepDataChannelOpen(ChannelType requestedChannelType) : this(requestedChannelType, "", "") { }
        public DcepDataChannelOpen(ChannelType requestedChannelType, string channelLabel, string subprotocol)
        {
            this.ChannelType = requestedChannelType;
            this.SubProtocol = subprotocol;
            this.MessageType = DcepMessageType.DataChannelOpen;
            this.Label = channelLabel;
            this.ChannelPriority = 256;
            this.ReliabilityParameter = 0;
        }
    }
}
