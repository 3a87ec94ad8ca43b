using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// FEC protection parameters.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FecProtectionParameters
    {
        /// <summary>
        /// Gets/sets the protection rate.
        /// </summary>
        public int Rate { get; set; }

        /// <summary>
        /// Gets/sets whether to use UEP protection.
        /// </summary>
        public bool UseUepProtection { get; set; }

        /// <summary>
        /// Gets/sets the max number of prior frames to use when protecting this frame.
        /// </summary>
        public int MaxFrames { get; set; }

        /// <summary>
        /// Gets/sets the FEC mask type.
        /// </summary>
        public FecMaskType MaskType { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="FecProtectionParameters"/> class.
        /// </summary>
        public FecProtectionParameters()
        {
            // Defaults: rate 15, no UEP, one frame of history, random mask.
            Rate = 15;
            UseUepProtection = false;
            MaxFrames = 1;
            MaskType = FecMaskType.Random;
        }
    }
}
