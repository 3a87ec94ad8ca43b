/*
 * Short priority levels for reliable channels, each double the one below.
 */
namespace VALMEBEX.IceLink.Reliable
{
    internal class ChannelPriority
    {
        public const short BelowNormal = 128;
        public const short Normal = 256;
        public const short High = 512;
        public const short ExtraHigh = 1024;
    }
}
