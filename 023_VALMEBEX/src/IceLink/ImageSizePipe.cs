using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class ImageSizePipe : VideoPipe
    {
        # region Public Properties

        /// <summary>
        /// The minimum supported size.
        /// </summary>
        public virtual Size MinSupportedSize
        {
            // Null means no bound. Subclasses override this.
            get { return null; }
        }

        /// <summary>
        /// The maximum supported size.
        /// </summary>
        public virtual Size MaxSupportedSize
        {
            get { return null; }
        }

        /// <summary>
        /// If true, the output size will always be set to the fixed value
        /// returned by the SupportedSize property. Downstream filters will
        /// still attempt to influence the output, but this filter will have the
        /// final say. If false, the pipeline will attempt to influence the output
        /// and this filter will adapt.
        /// </summary>
        /// <value><c>true</c> if static size; otherwise, <c>false</c>.</value>
        public bool StaticOutputSize
        {
            get;
            set;
        }

        public override Size MinInputSize
        {
            get { return null; }
        }

        public override Size MaxInputSize
        {
            get { return null; }
        }

        /// <summary>
        /// Starts from the supported minimum. When not static, the largest of the outputs' minimums
        /// wins.
        /// </summary>
        public override Size MinOutputSize
        {
            get
            {
                // Start with the supported minimum.
                Size min = MinSupportedSize;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputSize)
                {
                    foreach (var output in Outputs)
                    {
                        min = ConstraintUtility.Max(min, output.MinInputSize);
                    }
                }

                // Done.
                return min;
            }
        }

        /// <summary>
        /// Starts from the target. When not static, the smallest of the outputs' maximums wins.
        /// </summary>
        public override Size MaxOutputSize
        {
            get
            {
                // Start with the target.
                Size max = TargetOutputSize;

                // If we are not set to static, then also start with
                // the output constraints.
                if (!StaticOutputSize)
                {
                    foreach (var output in Outputs)
                    {
                        max = ConstraintUtility.Min(max, output.MaxInputSize);
                    }
                }

                // Done.
                return max;
            }
        }

        public override Size TargetOutputSize
        {
            get { return TargetSize; }
            protected set { TargetSize = value; }
        }

        /// <summary>
        /// The target size of the video, clamped to the supported range.
        /// </summary>
        public virtual Size TargetSize
        {
            // The stored value is kept unclamped and is clamped on every read against the
            // supported sizes.
            get { return ConstraintUtility.Clamp(_TargetSize, MinSupportedSize, MaxSupportedSize); }
            set
            {
                _TargetSize = value;
            }
        }
        private Size _TargetSize;

        /// <summary>
        /// The current size of the video.
        /// </summary>
        public virtual Size Size
        {
            // Null until the first change in DoPreProcessFrame.
            get { return ConstraintUtility.Clamp(_Size, MinSupportedSize, MaxSupportedSize); }
            protected set
            {
                _Size = value;
            }
        }
        private Size _Size;

        public override string Label
        {
            get { return "Image Size Pipe"; }
        }

        # endregion

        # region Constructors

        /// <summary>
        /// Only the output format is given here. The base class receives just that format.
        /// </summary>
        public ImageSizePipe(VideoFormat outputFormat)
            : base(outputFormat)
        {
        }

        public ImageSizePipe(VideoFormat inputFormat, VideoFormat outputFormat)
            : base(inputFormat, outputFormat)
        {
        }

        # endregion

        # region Virtual Methods

        /// <summary>
        /// Called before the size is changed.
        /// </summary>
        protected virtual void SizeChanging(Size oldSize, Size newSize)
        {
        }

        /// <summary>
        /// Called after the size has been changed. Useful for restarting pipeline when needed.
        /// </summary>
        protected virtual void SizeChanged(Size oldSize, Size newSize)
        {
        }

        # endregion

        # region Base Class Override Methods

        /// <summary>
        /// Pre-process the frame. Do quick and inexpensive changes to the input buffers.
        /// Useful for setting the size dynamically, drawing counters on the frame, etc.
        /// </summary>
        /// <param name="frame">The frame.</param>
        /// <param name="inputBuffer">The input frame buffer.</param>
        protected override void DoPreProcessFrame(VideoFrame frame, VideoBuffer inputBuffer)
        {
            // Call super.
            base.DoPreProcessFrame(frame, inputBuffer);

            // Get current size.
            Size size = Size;

            // Get max output size.
            Size maxOutput = MaxOutputSize;

            // Check for a change.
            if (maxOutput != null && !maxOutput.IsEquivalent(size))
            {
                // Log.
                if (size != null)
                {
                    // Skipped on the first change, while the current size is still null.
                    Log.Debug(string.Format("Changing {0} size from {1} to {2}.",
                        Label, size.ToString(), maxOutput.ToString()));
                }

                // Trigger.
                SizeChanging(size, maxOutput);

                // Change.
                Size = maxOutput;

                // Trigger.
                SizeChanged(size, maxOutput);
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
