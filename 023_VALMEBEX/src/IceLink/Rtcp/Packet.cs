using System;
#if !SILVERLIGHT
using System.Collections.Generic;
#endif

namespace VALMEBEX.IceLink.Rtcp
{
    internal class Packet
    {
        #region Variables/Accessors

        private DataBuffer _Buffer = null;
        public DataBuffer Buffer
        {
            get
            {
                return _Buffer;
            }
            private set
            {
                _Buffer = value;
            }
        }

        public int Version
        {
            get
            {
                return Buffer.Read2(0, 0);
            }
            set
            {
                Buffer.Write2(value, 0, 0);
            }
        }

        public bool Padding
        {
            get
            {
                return Buffer.Read1(0, 2);
            }
            set
            {
                Buffer.Write1(value, 0, 2);
            }
        }

        public int Byte1Last5Bits
        {
            get
            {
                return Buffer.Read5(0, 3);
            }
            set
            {
                Buffer.Write5(value, 0, 3);
            }
        }

        public int PayloadType
        {
            get
            {
                return Buffer.Read8(1);
            }
            set
            {
                Buffer.Write8(value, 1);
            }
        }

        public int PayloadLength
        {
            get
            {
                return (PayloadLengthWithPadding - PaddingLength);
            }
        }

        public int PayloadLengthWithPadding
        {
            get
            {
                return (Buffer.Read16(2) * 4);
            }
            set
            {
                Buffer.Write16(value / 4, 2);
            }
        }

        public int PaddingLength
        {
            get
            {
                if (!Padding)
                {
                    return 0;
                }
                return Buffer.Read8(Buffer.Length - 1);
            }
            private set
            {
                Padding = value > 0;
                for (int i = 0; i < value; i++)
                {
                    Buffer.Write8(BitAssistant.CastByte(i < (value - 1) ? 0 : value), (Buffer.Length - value) + i);
                }
            }
        }

        public DataBuffer Payload
        {
            get
            {
                return Buffer.Subset(4, PayloadLength);
            }
            set
            {
                if (value.Length > PayloadLength)
                {
                    throw new Exception("Cannot set RTCP Payload as the value length is longer than the payload length");
                }
                Buffer.Write(value, 4);
            }
        }

        public int Length
        {
            get
            {
                return (Packet.HeaderSize + PayloadLengthWithPadding);
            }
        }

        #endregion

        #region Constructors

        private const int HeaderSize = 4;

        public Packet() : this(DataBuffer.Allocate(4))
        {
        }

        public Packet(DataBuffer buffer)
        {
            Buffer = buffer;

            if (buffer.Length < Packet.HeaderSize)
            {
                throw new Exception("Invalid RTCP databuffer. Length must be at least " + Packet.HeaderSize + " bytes.");
            }
            Version = 2;
            if (PayloadLengthWithPadding == 0 && buffer.Length > Packet.HeaderSize)
            {
                PayloadLengthWithPadding = (buffer.Length - Packet.HeaderSize);
                PaddingLength = 0;
            }
        }

        public static int NextLength(DataBuffer buffer, int offset)
        {
            if (offset + 4 > buffer.Length)
            {
                return -1;
            }
            return (4 + (buffer.Read16(offset + 2) * 4));
        }

        public static Packet[] Parse(DataBuffer buffer)
        {
            if (buffer == null)
            {
                return null;
            }

            List<Packet> newpackets = new List<Packet>();

            var offset = 0;
            while (offset < buffer.Length)
            {
                var nextLength = Packet.NextLength(buffer, offset);
                if (nextLength < 0)
                {
                    Log.Error("Malformed RTCP packet detected. Only " + (buffer.Length - offset) + " bytes remain but the header requires " + Packet.HeaderSize);
                    return null;
                }
                if (nextLength > buffer.Length - offset)
                {
                    Log.Error("Malformed RTCP packet detected. Length indicates " + nextLength + " but the buffer is only " + (buffer.Length - offset));
                    return null;
                }
                var packet = new Packet(buffer.Subset(offset, nextLength));
                if (packet.PaddingLength > packet.PayloadLengthWithPadding)
                {
                    Log.Error("Malformed RTCP packet detected. Padding length " + packet.PaddingLength + " exceeds the payload length " + packet.PayloadLengthWithPadding);
                    return null;
                }
                newpackets.Add(packet);
                offset += nextLength;
            }

            return newpackets.ToArray();
        }

        #endregion

        #region Tests

        public static void Test()
        {
            Packet packet = new Packet();
            if (packet.Length != Packet.HeaderSize)
            {
                throw new Exception("Empty constructor test failed.");
            }

            //test deserialization
            DataBuffer buffer = DataBuffer.Allocate(12);
            buffer.Write2(1, 0, 0);
            buffer.Write5(2, 0, 3);
            buffer.Write8(202, 1);
            buffer.Write16(3, 2);
            buffer.Write32(4294967295, 4);
            packet = new Packet(buffer);
            if (packet.Version != 2)
            {
                throw new Exception("RTCP Version test failed.");
            }
            if (packet.Padding)
            {
                throw new Exception("RTCP Padding test failed.");
            }
            if (packet.Byte1Last5Bits != 2)
            {
                throw new Exception("RTCP Byte1Last5Bits test failed.");
            }
            if (packet.PayloadType != 202)
            {
                throw new Exception("RTCP PayloadType test failed.");
            }
            if (packet.PayloadLengthWithPadding != 8)
            {
                throw new Exception("RTCP PayloadLengthWithPadding test failed.");
            }

            //test padding
            packet.PaddingLength = 5;
            if (packet.PaddingLength != 5 || !packet.Padding || packet.Buffer.Read32(4) != 4294967040)
            {
                throw new Exception("RTCP PaddingLength test failed.");
            }
        }

        #endregion
    }
}
