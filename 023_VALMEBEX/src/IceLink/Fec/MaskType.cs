/*
 * Two FEC mask kinds, random and bursty, numbered from 1.
 */
namespace VALMEBEX.IceLink.Fec
{
    internal enum MaskType
    {
        Random = 1,
        Bursty = 2
    }
}
