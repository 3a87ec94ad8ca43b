/*
 * Pairs a packet DataBuffer and a type byte with a TcbState; the state-only constructor chains
 * through with a null PacketBytes.
 */
using System;
using VALMEBEX;

namespace VALMEBEX.IceLink.Sctp
{
    internal class ResendArgs
    {
        public byte Type { get; set; }

        public DataBuffer PacketBytes { get; set; }

        public TcbState State { get; protected set; }

        public ResendArgs(DataBuffer packetBytes, TcbState state)
        {
            PacketBytes = packetBytes;
            State = state;
        }

        public ResendArgs(TcbState state) : this(null, state)
        {
        }
    }
}
