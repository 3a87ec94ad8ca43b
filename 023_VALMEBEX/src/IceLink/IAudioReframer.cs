namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an Audio Reframer.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IAudioReframer
    {
        /// <summary>
        /// Gets or sets a value indicating whether to disable Timestamp reset.
        /// </summary>
        /// <value>
        /// <c>true</c> if disable Timestamp reset; otherwise, <c>false</c>.
        /// </value>
        bool DisableTimestampReset { get; set; }

        /// <summary>
        /// Gets or sets a value indicating whether to force Timestamp reset.
        /// </summary>
        /// <value>
        /// <c>true</c> if force Timestamp reset; otherwise, <c>false</c>.
        /// </value>
        bool ForceTimestampReset { get; set; }

        /// <summary>
        /// Gets or sets the Timestamp reset interval.
        /// </summary>
        /// <value>
        /// The Timestamp reset interval.
        /// </value>
        int TimestampResetInterval { get; set; }

        /// <summary>
        /// Gets or sets the frame duration.
        /// </summary>
        /// <value>
        /// The frame duration.
        /// </value>
        double FrameDuration { get; set; }
    }
}
