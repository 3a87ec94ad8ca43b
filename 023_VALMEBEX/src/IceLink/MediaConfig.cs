using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a media configuration.
    /// </summary>
    /// <typeparam name="TConfig">The media configuration type.</typeparam>
    [ComVisible(true)]
    public abstract class MediaConfig<TConfig> where TConfig : MediaConfig<TConfig>
    {
        /// <summary>
        /// Gets the clock rate.
        /// </summary>
        public int ClockRate { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="MediaConfig{TConfig}"/> class.
        /// </summary>
        /// <param name="clockRate">The clock rate.</param>
        public MediaConfig(int clockRate)
        {
            // The setter is private, so the clock rate is fixed once the config is constructed.
            ClockRate = clockRate;
        }

        /// <summary>
        /// Determines whether [is equivalent] [the specified config].
        /// </summary>
        /// <param name="config">The config.</param>
        /// <returns>True if equivalent, False otherwise.</returns>
        public virtual bool IsEquivalent(TConfig config)
        {
            // A null config is never equivalent.
            if (config == null)
            {
                return false;
            }
            // Only the clock rate is compared here. The method is virtual, so subclasses can add
            // their own fields.
            return (ClockRate == config.ClockRate);
        }
    }
}
