/*
 * Byte codes for the family field of STUN address attributes.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun
{
    [ComVisible(true)]
    public class AddressFamily
    {
        public static byte IPv4 { get { return 0x01; } }
        public static byte IPv6 { get { return 0x02; } }
    }
}
