/*
 * Describes audio media by the clock rate held in MediaConfig plus a channel count, formats both
 * for display, and extends the base equivalence test with a channel-count check.
 */
using System;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AudioConfig : MediaConfig<AudioConfig>
    {
        public Int32 ChannelCount
        {
            get;
            private set;
        }

        public AudioConfig(Int32 clockRate, Int32 channelCount) : base(clockRate)
        {
            ChannelCount = channelCount;
        }

        public override String ToString()
        {
            return String.Format("Clock Rate: {0}, Channel Count: {1}", ClockRate.ToString(), ChannelCount.ToString());
        }

        /// <summary>
        /// The base comparison runs first, so 48000 Hz with 2 channels against 48000 Hz with 1
        /// channel fails here even when the base agrees.
        /// </summary>
        public override Boolean IsEquivalent(AudioConfig config)
        {
            if (!base.IsEquivalent(config))
            {
                return false;
            }

            return (ChannelCount == config.ChannelCount);
        }
    }
}
