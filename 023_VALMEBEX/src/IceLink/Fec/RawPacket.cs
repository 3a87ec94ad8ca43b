/*
 * Fixed buffer of Context.IPPacketSize bytes plus Length, the count of bytes in use.
 */
namespace VALMEBEX.IceLink.Fec
{
    internal class RawPacket
    {        
        public int Length { get; set; }
        public byte[] Data { get; private set; }

        public RawPacket()
        {
            Length = 0;
            Data = new byte[Context.IPPacketSize];
        }
    }
}
