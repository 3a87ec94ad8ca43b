/*
 * Encodes and decodes DCEP control messages. The first byte of a payload picks the message class,
 * and the channel-type byte of an open request maps to and from ChannelType. Subclasses supply
 * GetBytes and set MessageType in their constructors.
 */
using System;

namespace VALMEBEX.IceLink.Reliable.Rtc
{
    internal abstract class DcepMessage
    {
        /// <summary>
        /// Returns a byte array with the IETF WebRTC data channel message content.
        /// </summary>
        public abstract byte[] GetBytes();

        static public DcepMessage ParseBytes(DataBuffer buffer)
        {
            // Only open and ack types are recognized; any other first byte yields null rather than
            // an exception.
            int messageType = buffer.Read8(0);
            if (messageType == DcepMessageType.DataChannelOpen)
            {
                return DcepDataChannelOpen.ParseBytes(buffer);
            }
            else if (messageType == DcepMessageType.DataChannelAck)
            {
                return DcepDataChannelAck.ParseBytes(buffer);
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// The ordered variants use 0, 1 and 2, and each unordered variant is the same value plus
        /// 128. For example, PartialReliableTimedUnordered is 2 + 128 = 130. GetByteFromChannelType
        /// must stay the inverse of this table.
        /// </summary>
        static public ChannelType ParseChannelTypeByte(int typeByte)
        {
            if (typeByte == 0) return ChannelType.Reliable;
            if (typeByte == 128) return ChannelType.ReliableUnordered;
            if (typeByte == 1) return ChannelType.PartialReliableREXMIT;
            if (typeByte == 129) return ChannelType.PartialReliableREXMITUnordered;
            if (typeByte == 2) return ChannelType.PartialReliableTimed;
            if (typeByte == 130) return ChannelType.PartialReliableTimedUnordered;
            throw new Exception("Reliable Data: unknow channel type.");
        }

        static public int GetByteFromChannelType(ChannelType type)
        {
            if (type == ChannelType.Reliable) return 0;
            if (type == ChannelType.ReliableUnordered) return BitAssistant.CastByte(128);
            if (type == ChannelType.PartialReliableREXMIT) return 1;
            if (type == ChannelType.PartialReliableREXMITUnordered) return BitAssistant.CastByte(129);
            if (type == ChannelType.PartialReliableTimed) return 2;
            if (type == ChannelType.PartialReliableTimedUnordered) return BitAssistant.CastByte(130);
            throw new Exception("Reliable Data: unknown channel type.");
        }

        /// <summary>
        /// Returns null for acks, unknown types and malformed open messages alike, so callers can
        /// only tell whether an open request was found.
        /// </summary>
        static internal DcepDataChannelOpen TryParseAsDataChannelOpenMessage(Sctp.Message msg)
        {
            DcepMessage dataMsg = ParseBytes(msg.Payload);
            if (dataMsg == null)
            {
                return null;
            }

            if (dataMsg.MessageType == DcepMessageType.DataChannelOpen)
            {
                return (DcepDataChannelOpen)dataMsg;
            }
            return null;
        }

        /// <summary>
        /// The message type associated with this message.
        /// </summary>
        public int MessageType { get; protected set; }
    }
}
