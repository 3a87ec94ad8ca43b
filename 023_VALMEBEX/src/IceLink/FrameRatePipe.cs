using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class FrameRatePipe : VideoPipe
    {
        # region Member Variables

        /// <summary>
        /// -1 means unset. Clamp receives it together with the supported bounds.
        /// </summary>
        private double _TargetFrameRate = -1;
        private double _FrameRate = -1;

        # endregion

        # region Public Properties

        /// <summary>
        /// The minimum supported frame rate.
        /// </summary>
        public virtual double MinSupportedFrameRate
        {
            // -1 is returned by default. Subclasses override this to give a real bound.
            get { return -1; }
        }

        /// <summary>
        /// The maximum supported frame rate.
        /// </summary>
        public virtual double MaxSupportedFrameRate
        {
            get { return -1; }
        }

        /// <summary>
        /// If true, the output frame-rate will always be set to the fixed value
        /// returned by the SupportedFrameRate property. Downstream filters will
        /// still attempt to influence the output, but this filter will have the
        /// final say. If false, the pipeline will attempt to influence the output
        /// and this filter will adapt.
        /// </summary>
        /// <value><c>true</c> if static frame rate; otherwise, <c>false</c>.</value>
        public bool StaticOutputFrameRate
        {
            get;
            set;
        }

        /// <summary>
        /// -1 is returned here and for the maximum input rate as well.
        /// </summary>
        public override double MinInputFrameRate
        {
            get { return -1; }
        }

        public override double MaxInputFrameRate
        {
            get { return -1; }
        }

        /// <summary>
        /// Starts from the supported minimum. When not static, each output can raise it, so the
        /// most demanding output sets the floor.
        /// </summary>
        public override double MinOutputFrameRate
        {
            get
            {
                // Start with the supported minimum.
                double min = MinSupportedFrameRate;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputFrameRate)
                {
                    foreach (var output in Outputs)
                    {
                        min = ConstraintUtility.Max(min, output.MinInputFrameRate);
                    }
                }

                // Done.
                return min;
            }
        }

        /// <summary>
        /// Starts from the target. When not static, each output can lower it, so the tightest
        /// output sets the ceiling. When static, the output limits are ignored.
        /// </summary>
        public override double MaxOutputFrameRate
        {
            get
            {
                // Start with the target.
                double max = TargetOutputFrameRate;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputFrameRate)
                {
                    foreach (var output in Outputs)
                    {
                        max = ConstraintUtility.Min(max, output.MaxInputFrameRate);
                    }
                }

                // Done.
                return max;
            }
        }

        public override double TargetOutputFrameRate
        {
            get { return TargetFrameRate; }
            // Writes through to TargetFrameRate, so the clamp applies on read.
            protected set { TargetFrameRate = value; }
        }

        /// <summary>
        /// The target frame-rate of the video, clamped to the supported range.
        /// </summary>
        public virtual double TargetFrameRate
        {
            // The stored value is kept unclamped. Clamping happens on every read, so a later
            // change to the supported range takes effect right away.
            get { return ConstraintUtility.Clamp(_TargetFrameRate, MinSupportedFrameRate, MaxSupportedFrameRate); }
            set
            {
                _TargetFrameRate = value;
            }
        }

        /// <summary>
        /// The current frame-rate of the video.
        /// </summary>
        public virtual double FrameRate
        {
            // Clamped on read in the same way as TargetFrameRate.
            get { return ConstraintUtility.Clamp(_FrameRate, MinSupportedFrameRate, MaxSupportedFrameRate); }
            protected set
            {
                _FrameRate = value;
            }
        }

        public override string Label
        {
            get { return "Frame-Rate Pipe"; }
        }

        # endregion

        # region Constructors

        /// <summary>
        /// Instantiate a frame rate pipe.
        /// </summary>
        /// <param name="format"></param>
        public FrameRatePipe(VideoFormat format)
            : base(format.Clone(), format.Clone())
        {
        }

        # endregion

        # region Virtual Methods

        /// <summary>
        /// Called before the frame rate is changed.
        /// </summary>
        protected virtual void FrameRateChanging(double oldFrameRate, double newFrameRate)
        {
        }

        /// <summary>
        /// Called after the frame rate has been changed. Useful for restarting pipeline when needed.
        /// </summary>
        protected virtual void FrameRateChanged(double oldFrameRate, double newFrameRate)
        {
        }

        # endregion

        # region Base Class Overrides

        /// <summary>
        /// Pre-process the frame. Do quick and inexpensive changes to the input buffers.
        /// Useful for setting the frame rate dynamically, drawing counters on the frame, etc.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input frame buffer.</param>
        protected override void DoPreProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // Call super.
            base.DoPreProcessFrame(frame, inputBuffer);

            // Get current frame rate.
            double frameRate = FrameRate;

            // Get max output frame rate.
            double maxOutput = ConstraintUtility.Clamp(MaxOutputFrameRate, MinSupportedFrameRate, MaxSupportedFrameRate);

            // Check for a change.
            if (maxOutput > 0 && maxOutput != frameRate)
            {
                // Log.
                if (frameRate > 0)
                {
                    // The old rate is captured before FrameRate is assigned, so both callbacks
                    // receive the previous value.
                    Log.Debug(string.Format("Changing {0} frame-rate from {1}fps to {2}fps.",
                        Label, frameRate.ToString(), maxOutput.ToString()));
                }

                // Trigger.
                FrameRateChanging(frameRate, maxOutput);

                // Change.
                FrameRate = maxOutput;

                // Trigger.
                FrameRateChanged(frameRate, maxOutput);
            }
        }

        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // Frames pass through without change. Only the frame-rate settings are adapted here.
            RaiseFrame(frame);
        }

        protected override void DoDestroy()
        {
        }

        # endregion
    }
}
