/*
 * Integer packetization mode values as they appear in the format parameters. Default picks
 * NonInterleaved (1), which makes Packet.Packetize use STAP-A and FU-A.
 */
namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class PacketizationMode
    {
        public static int Default { get { return PacketizationMode.NonInterleaved; } }
        public static int SingleNal { get { return 0; } }
        public static int NonInterleaved { get { return 1; } }
        public static int Interleaved { get { return 2; } }
    }
}
