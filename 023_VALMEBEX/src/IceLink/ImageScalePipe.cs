using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class ImageScalePipe : VideoPipe
    {
        # region FieldsStatic

        /// <summary>
        /// -1 means unset until a value is assigned.
        /// </summary>
        private double _TargetScale = -1;
        private double _Scale = -1;

        # endregion

        # region Public Properties

        /// <summary>
        /// The minimum supported ratio.
        /// </summary>
        public virtual double MinSupportedScale
        {
            // -1 is returned by default. Subclasses override this to give a real bound.
            get { return -1; }
        }

        /// <summary>
        /// The maximum supported ratio.
        /// </summary>
        public virtual double MaxSupportedScale
        {
            get { return -1; }
        }

        /// <summary>
        /// If true, the output ratio will always be set to the fixed value
        /// returned by the SupportedScale property. Downstream filters will
        /// still attempt to influence the output, but this filter will have the
        /// final say. If false, the pipeline will attempt to influence the output
        /// and this filter will adapt.
        /// </summary>
        /// <value><c>true</c> if static ratio; otherwise, <c>false</c>.</value>
        public bool StaticOutputScale
        {
            get;
            set;
        }

        public override double MinInputScale
        {
            get { return -1; }
        }

        public override double MaxInputScale
        {
            get { return -1; }
        }

        /// <summary>
        /// Starts from the supported minimum. When not static, each output can only raise it.
        /// </summary>
        public override double MinOutputScale
        {
            get
            {
                // Start with the supported minimum.
                double min = MinSupportedScale;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputScale)
                {
                    foreach (var output in Outputs)
                    {
                        min = ConstraintUtility.Max(min, output.MinInputScale);
                    }
                }

                // Done.
                return min;
            }
        }

        /// <summary>
        /// Starts from the target. When not static, each output can only lower it.
        /// </summary>
        public override double MaxOutputScale
        {
            get
            {
                // Start with the target.
                double max = TargetOutputScale;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputScale)
                {
                    foreach (var output in Outputs)
                    {
                        max = ConstraintUtility.Min(max, output.MaxInputScale);
                    }
                }

                // Done.
                return max;
            }
        }

        public override double TargetOutputScale
        {
            get { return TargetScale; }
            protected set { TargetScale = value; }
        }

        /// <summary>
        /// The target ratio of the video, clamped to the supported range.
        /// </summary>
        public virtual double TargetScale
        {
            // The stored value is kept unclamped and is clamped on every read.
            get { return ConstraintUtility.Clamp(_TargetScale, MinSupportedScale, MaxSupportedScale); }
            set
            {
                _TargetScale = value;
            }
        }

        /// <summary>
        /// The current ratio of the video.
        /// </summary>
        public virtual double Scale
        {
            get { return ConstraintUtility.Clamp(_Scale, MinSupportedScale, MaxSupportedScale); }
            protected set
            {
                _Scale = value;
            }
        }

        public override string Label
        {
            get { return "Image Scale Pipe"; }
        }

        # endregion

        # region Constructors

        public ImageScalePipe(VideoFormat outputFormat)
            : base(outputFormat)
        {
        }

        public ImageScalePipe(VideoFormat inputFormat, VideoFormat outputFormat)
            : base(inputFormat, outputFormat)
        {
        }

        # endregion

        # region Virtual Methods

        /// <summary>
        /// Called before the ratio is changed.
        /// </summary>
        protected virtual void ScaleChanging(double oldScale, double newScale)
        {
        }

        /// <summary>
        /// Called after the ratio has been changed. Useful for restarting pipeline when needed.
        /// </summary>
        protected virtual void ScaleChanged(double oldScale, double newScale)
        {
        }

        # endregion

        # region Base Class Overrides

        /// <summary>
        /// Pre-process the frame. Do quick and inexpensive changes to the input buffers.
        /// Useful for setting the ratio dynamically, drawing counters on the frame, etc.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input frame buffer.</param>
        protected override void DoPreProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // Call super.
            base.DoPreProcessFrame(frame, inputBuffer);

            // Get current ratio.
            double scale = Scale;

            // Get max output ratio.
            double maxOutput = MaxOutputScale;

            // Check for a change.
            if (maxOutput > 0 && maxOutput != scale)
            {
                // Log.
                if (scale > 0)
                {
                    Log.Debug(string.Format("Changing {0} scale from {1} to {2}.",
                        Label, scale.ToString(), maxOutput.ToString()));
                }

                // Trigger.
                ScaleChanging(scale, maxOutput);

                // Change.
                Scale = maxOutput;

                // Trigger.
                ScaleChanged(scale, maxOutput);
            }
        }

        protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // Frames pass through without change.
            RaiseFrame(frame);
        }

        protected override void DoDestroy()
        {
        }

        # endregion
    }
}
