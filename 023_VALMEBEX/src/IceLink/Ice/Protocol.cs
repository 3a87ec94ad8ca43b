/*
 * Transport protocols UDP and TCP; default zero names neither.
 */
namespace VALMEBEX.IceLink.Ice
{
    internal enum Protocol
    {
        Udp = 1,
        Tcp = 2
    }
}
