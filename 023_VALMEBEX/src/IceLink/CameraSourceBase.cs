using System;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A base camera source.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class CameraSourceBase : VideoSource
    {
        #region Fields

        /// <summary>
        /// -1 marks a rate that has not been set, matching the value the Config setter stores when
        /// cleared.
        /// </summary>
        double _TargetFrameRate = -1;
        double _FrameRate = -1;
        Size _TargetSize;
        Size _Size;

        #endregion

        #region Properties

        /// <summary>
        /// Gets the minimum supported size.
        /// </summary>
        public virtual Size MinSupportedSize
        {
            get { return null; }
        }

        /// <summary>
        /// Gets the maximum supported size.
        /// </summary>
        public virtual Size MaxSupportedSize
        {
            get { return null; }
        }

        /// <summary>
        /// Gets or sets whether or not the output size is static. False by default. If true, the
        /// output size constraints will be limited by the camera and not the consumers.
        /// </summary>
        public bool StaticOutputSize { get; set; }

        /// <summary>
        /// Gets the minimum output size.
        /// </summary>
        public override Size MinOutputSize
        {
            // Starts at the camera minimum and is raised to the largest MinInputSize among
            // consumers. StaticOutputSize skips consumers entirely.
            get
            {
                var min = MinSupportedSize;
                if (!StaticOutputSize)
                {
                    foreach (var output in Outputs)
                    {
                        min = ConstraintUtility.Max(min, output.MinInputSize);
                    }
                }
                return min;
            }
        }

        /// <summary>
        /// Gets the maximum output size.
        /// </summary>
        public override Size MaxOutputSize
        {
            get
            {
                // Starts from the target, not from MaxSupportedSize, so the target caps the range.
                // Consumers can only lower it further.
                var max = TargetOutputSize;
                if (!StaticOutputSize)
                {
                    foreach (var output in Outputs)
                    {
                        max = ConstraintUtility.Min(max, output.MaxInputSize);
                    }
                }
                return max;
            }
        }

        /// <summary>
        /// Gets the target output size.
        /// </summary>
        public override Size TargetOutputSize
        {
            get { return TargetSize; }
            protected set { TargetSize = value; }
        }

        /// <summary>
        /// Gets or sets the target size.
        /// </summary>
        public virtual Size TargetSize
        {
            get {
                // Clamped on every read; the stored value stays as set. A target outside the
                // camera's limits is reported within them, so a get may differ from the last set.
                return ConstraintUtility.Clamp(_TargetSize, MinSupportedSize, MaxSupportedSize);
            }
            set {
                // Rejecting null keeps a fallback for Size, which uses the target when no actual
                // size has been set.
                if (value == null) throw new Exception("Target size cannot be null.");
                _TargetSize = value;
            }
        }

        /// <summary>
        /// Gets the size (based on TargetSize, never null).
        /// </summary>
        public virtual Size Size
        {
            // An actual size set by a subclass wins. Once cleared through Config = null, the
            // target is used again.
            get { return ConstraintUtility.Clamp(_Size ?? _TargetSize, MinSupportedSize, MaxSupportedSize); }
            protected set { _Size = value; }
        }

        /// <summary>
        /// Gets the minimum supported frame-rate.
        /// </summary>
        public virtual double MinSupportedFrameRate
        {
            get { return -1; }
        }

        /// <summary>
        /// Gets the maximum supported frame-rate.
        /// </summary>
        public virtual double MaxSupportedFrameRate
        {
            get { return -1; }
        }

        /// <summary>
        /// Gets or sets whether or not the output frame-rate is static. False by default. If true, the
        /// output frame-rate constraints will be limited by the camera and not the consumers.
        /// </summary>
        public bool StaticOutputFrameRate { get; set; }

        /// <summary>
        /// Gets the minimum output frame-rate.
        /// </summary>
        public override double MinOutputFrameRate
        {
            get
            {
                double min = MinSupportedFrameRate;
                if (!StaticOutputFrameRate)
                {
                    foreach (var output in Outputs)
                    {
                        min = ConstraintUtility.Max(min, output.MinInputFrameRate);
                    }
                }
                return min;
            }
        }

        /// <summary>
        /// Gets the maximum output frame-rate.
        /// </summary>
        public override double MaxOutputFrameRate
        {
            get
            {
                // Starts from the target rate. Consumers' MaxInputFrameRate can only lower it
                // unless StaticOutputFrameRate is set.
                double max = TargetOutputFrameRate;
                if (!StaticOutputFrameRate)
                {
                    foreach (var output in Outputs)
                    {
                        max = ConstraintUtility.Min(max, output.MaxInputFrameRate);
                    }
                }
                return max;
            }
        }

        /// <summary>
        /// Gets the target output frame-rate.
        /// </summary>
        public override double TargetOutputFrameRate
        {
            get { return TargetFrameRate; }
            protected set { TargetFrameRate = value; }
        }

        /// <summary>
        /// Gets or sets the target frame-rate.
        /// </summary>
        public virtual double TargetFrameRate
        {
            get { return ConstraintUtility.Clamp(_TargetFrameRate, MinSupportedFrameRate, MaxSupportedFrameRate); }
            protected set {
                // Zero and negative rates are rejected, so -1 can only remain from the field
                // initializer.
                if (value <= 0) throw new Exception("Target frame-rate must be a positive number.");
                _TargetFrameRate = value;
            }
        }

        /// <summary>
        /// Gets the frame-rate (based on TargetFrameRate).
        /// </summary>
        public virtual double FrameRate
        {
            // The actual rate is used when set, otherwise the target rate, then clamped. For
            // example, with _FrameRate unset, a target of 30 and a maximum supported rate of 25,
            // the result is 25.
            get { return ConstraintUtility.Clamp(ConstraintUtility.Coalesce(_FrameRate, _TargetFrameRate), MinSupportedFrameRate, MaxSupportedFrameRate); }
            protected set { _FrameRate = value; }
        }

        /// <summary>
        /// Gets or sets the target config.
        /// </summary>
        public VideoConfig TargetConfig
        {
            // Built from the clamped values, so reading this back can differ from the config that
            // was assigned.
            get { return new VideoConfig(TargetSize, TargetFrameRate); }
            set {
                if (value == null) throw new Exception("Target configuration cannot be null.");
                // Size is stored before the frame rate is checked. A non-positive rate throws
                // after the target size has already changed.
                TargetSize = value.Size;
                TargetFrameRate = value.FrameRate;
            }
        }

        /// <summary>
        /// Gets the configuration.
        /// </summary>
        public VideoConfig Config
        {
            get { return new VideoConfig(Size, FrameRate); }
            protected set
            {
                // Null clears the actual size and rate, so Size and FrameRate fall back to the
                // targets.
                if (value == null)
                {
                    Size = null;
                    FrameRate = -1;
                }
                else
                {
                    Size = value.Size;
                    FrameRate = value.FrameRate;
                }
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a new camera source.
        /// </summary>
        /// <param name="outputFormat">The output format.</param>
        /// <param name="targetConfig">The target configuration.</param>
        public CameraSourceBase(VideoFormat outputFormat, VideoConfig targetConfig)
            : base(outputFormat)
        {
            // Throws on a null config or a non-positive rate, so every source starts with a
            // non-null target size and a positive target rate.
            TargetConfig = targetConfig;
        }
        #endregion
    }
}
