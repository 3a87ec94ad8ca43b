using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
    /// <summary>
    /// Processes video.
    /// </summary>
	[ComVisible(true)]
    public abstract class VideoPipe : MediaPipe<IVideoOutput, IVideoOutputCollection, IVideoInput, IVideoInputCollection, VideoPipe, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IVideoInput {

		/// <summary>
		/// A value of -1 means the scale or frame rate is unconstrained. OutputCanProcessFrame
		/// skips any bound equal to -1, and the encoding setters reset to -1 when they receive
		/// null.
		/// </summary>
		private double _MinInputScale = -1;
		private double _MaxInputScale = -1;
		private double _MinOutputScale = -1;
		private double _MaxOutputScale = -1;
		private double _TargetOutputScale = -1;

		private double _MinInputFrameRate = -1;
		private double _MaxInputFrameRate = -1;
		private double _MinOutputFrameRate = -1;
		private double _MaxOutputFrameRate = -1;
		private double _TargetOutputFrameRate = -1;

        /// <summary>
        /// Size limits start out null, which means unconstrained. OutputCanProcessFrame skips the
        /// size checks when either side is null.
        /// </summary>
        private Size _MinInputSize;
        private Size _MaxInputSize;
        private Size _MinOutputSize;
		private Size _MaxOutputSize;
        private Size _TargetOutputSize;

		/// <summary>
		/// Creates a new video pipe.
		/// </summary>
		/// <param name="outputFormat">The output format.</param>
		public VideoPipe(VideoFormat outputFormat)
			: base(null, outputFormat) {
		}

        /// <summary>
        /// Creates a new video pipe.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        /// <param name="outputFormat">The output format.</param>
        public VideoPipe(VideoFormat inputFormat, VideoFormat outputFormat)
            : base(inputFormat, outputFormat) {
        }

        /// <summary>
        /// Creates a video frame.
        /// </summary>
        /// <param name="buffer">The video buffer.</param>
        /// <returns>
        /// The new frame.
        /// </returns>
        protected override VideoFrame CreateFrame(VideoBuffer buffer) {
            return new VideoFrame(buffer);
        }

        /// <summary>
        /// Creates a connection list.
        /// </summary>
        /// <param name="input">The object to which all connections are linked.</param>
        /// <returns>
        /// A connection list.
        /// </returns>
        protected override IVideoOutputCollection CreateOutputCollection(
            IVideoInput input) {
            return new IVideoOutputCollection(input);
        }

		/// <summary>
		/// Creates a connection list.
		/// </summary>
		/// <param name="output">The object to which all connections are linked.</param>
		/// <returns>
		/// A connection list.
		/// </returns>
		protected override IVideoInputCollection CreateInputCollection(
			IVideoOutput output) {
			return new IVideoInputCollection(output);
		}

		/// <summary>
		/// Gets whether or not this video pipe is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public override bool OverConstrainedInput {
			get {
				// The pipe is over-constrained on input if the base check fails or any of scale,
				// frame rate or size has a minimum it cannot reconcile with its maximum. Width and
				// height are covered through the size check.
				return (
					base.OverConstrainedInput ||
					this.OverConstrainedInputScale ||
					this.OverConstrainedInputFrameRate ||
					this.OverConstrainedInputSize);
			}
		}

		/// <summary>
		/// Gets whether or not this video pipe is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public override bool OverConstrainedOutput {
			get {
				// This mirrors OverConstrainedInput, but uses the upstream-facing (output) limits.
				return (
					base.OverConstrainedOutput ||
					this.OverConstrainedOutputScale ||
					this.OverConstrainedOutputFrameRate ||
					this.OverConstrainedOutputSize);
			}
		}

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedScale {
            get {
				// Input and output sides are judged separately. This is true if either side alone
				// is over-constrained, not if the two sides conflict with each other.
				return (this.OverConstrainedInputScale || this.OverConstrainedOutputScale);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputScale {
            get {
				// This uses the aggregated MinInputScale and MaxInputScale, so a conflict anywhere
				// among the downstream inputs shows up here.
				return ConstraintUtility.OverConstrained(this.MinInputScale, this.MaxInputScale);
            }
        }
        /// <summary>
        /// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedOutputScale {
            get {
				return ConstraintUtility.OverConstrained(this.MinOutputScale, this.MaxOutputScale);
            }
        }

		/// <summary>
		/// Gets or sets the minimum scale the downstream input will support.
		/// </summary>
		public virtual double MinInputScale { 
            get {
				// This starts from this pipe's own limit and folds in every connected downstream
				// input, so the result is the strictest minimum along the chain. With no outputs
				// connected, the pipe's own value is returned as is.
				double minInputScale = this._MinInputScale;
                // Outputs holds the downstream IVideoInput connections, which is why their input
                // limits are gathered here.
                foreach (IVideoInput input in this.Outputs) {
					minInputScale = ConstraintUtility.Max(minInputScale, input.MinInputScale);
                }
				return minInputScale;
            }
            protected set {
				this._MinInputScale = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum scale the downstream input will support.
		/// </summary>
		public virtual double MaxInputScale { 
            get {
				// Maximums are folded with Min, so the most restrictive downstream maximum wins.
				double maxInputScale = this._MaxInputScale;
                foreach (IVideoInput input in this.Outputs) {
					maxInputScale = ConstraintUtility.Min(maxInputScale, input.MaxInputScale);
                }
				return maxInputScale;
            }
            protected set {
				this._MaxInputScale = value;
            }
        }
		/// <summary>
		/// Gets or sets the minimum scale the upstream input will support.
		/// </summary>
		public virtual double MinOutputScale { 
            get {
				// Output limits come from the upstream side. Inputs holds the IVideoOutput
				// connections feeding this pipe.
				double minOutputScale = this._MinOutputScale;
                foreach (IVideoOutput output in this.Inputs) {
                    minOutputScale = ConstraintUtility.Max(minOutputScale, output.MinOutputScale);
                }
                return minOutputScale;
            }
            protected set {
				this._MinOutputScale = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum scale the upstream input will support.
		/// </summary>
		public virtual double MaxOutputScale { 
            get {
				// Upstream maximums are folded with Min, so the most restrictive one wins.
				double maxOutputScale = this._MaxOutputScale;
                foreach (IVideoOutput output in this.Inputs) {
                    maxOutputScale = ConstraintUtility.Min(maxOutputScale, output.MaxOutputScale);
                }
                return maxOutputScale;
            }
            protected set {
				this._MaxOutputScale = value;
            }
        }
		/// <summary>
		/// Gets the preferred scale (what would be sent downstream if there were no constraints).
		/// </summary>
		public virtual double TargetOutputScale { 
            get {
				// Each upstream target is folded into this pipe's own preference before clamping.
				double targetOutputScale = this._TargetOutputScale;
                foreach (IVideoOutput input in this.Inputs) {
                    targetOutputScale = ConstraintUtility.Min(targetOutputScale, input.TargetOutputScale);
                }
                // The target is clamped into the aggregated output range. A preference outside
                // what upstream allows never leaves this getter unclamped.
                return ConstraintUtility.Clamp(targetOutputScale, this.MinOutputScale, this.MaxOutputScale);
            }
            protected set {
				this._TargetOutputScale = value;
            }
        }

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedFrameRate {
            get {
				return (this.OverConstrainedInputFrameRate || this.OverConstrainedOutputFrameRate);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputFrameRate {
            get {
				return ConstraintUtility.OverConstrained(this.MinInputFrameRate, this.MaxInputFrameRate);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedOutputFrameRate {
            get {
				return ConstraintUtility.OverConstrained(this.MinOutputFrameRate, this.MaxOutputFrameRate);
            }
        }

		/// <summary>
		/// Gets or sets the minimum frame rate the downstream input will support.
		/// </summary>
		public virtual double MinInputFrameRate { 
            get {
				// This follows the same folding as MinInputScale: the strictest downstream minimum
				// frame rate wins, and -1 marks a bound that is not set.
				double minInputFrameRate = this._MinInputFrameRate;
                foreach (IVideoInput input in this.Outputs) {
					minInputFrameRate = ConstraintUtility.Max(minInputFrameRate, input.MinInputFrameRate);
                }
				return minInputFrameRate;
            }
            protected set {
				this._MinInputFrameRate = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum frame rate the downstream input will support.
		/// </summary>
		public virtual double MaxInputFrameRate { 
            get {
				// This follows the same folding as MaxInputScale, applied to frame rates.
				double maxInputFrameRate = this._MaxInputFrameRate;
                foreach (IVideoInput input in this.Outputs) {
					maxInputFrameRate = ConstraintUtility.Min(maxInputFrameRate, input.MaxInputFrameRate);
                }
				return maxInputFrameRate;
            }
            protected set {
				this._MaxInputFrameRate = value;
            }
        }
		/// <summary>
		/// Gets or sets the minimum frame rate the upstream input will support.
		/// </summary>
		public virtual double MinOutputFrameRate { 
            get {
				// Upstream minimum frame rates are folded with Max, starting from this pipe's own
				// value.
				double minOutputFrameRate = this._MinOutputFrameRate;
                foreach (IVideoOutput output in this.Inputs) {
                    minOutputFrameRate = ConstraintUtility.Max(minOutputFrameRate, output.MinOutputFrameRate);
                }
                return minOutputFrameRate;
            }
            protected set {
				this._MinOutputFrameRate = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum frame rate the upstream input will support.
		/// </summary>
		public virtual double MaxOutputFrameRate { 
            get {
				// Upstream maximum frame rates are folded with Min, starting from this pipe's own
				// value.
				double maxOutputFrameRate = this._MaxOutputFrameRate;
                foreach (IVideoOutput output in this.Inputs) {
                    maxOutputFrameRate = ConstraintUtility.Min(maxOutputFrameRate, output.MaxOutputFrameRate);
                }
                return maxOutputFrameRate;
            }
            protected set {
				this._MaxOutputFrameRate = value;
            }
        }
		/// <summary>
		/// Gets the preferred frame rate (what would be sent downstream if there were no constraints).
		/// </summary>
		public virtual double TargetOutputFrameRate { 
            get {
				double targetOutputFrameRate = this._TargetOutputFrameRate;
                foreach (IVideoOutput input in this.Inputs) {
                    targetOutputFrameRate = ConstraintUtility.Min(targetOutputFrameRate, input.TargetOutputFrameRate);
                }
                // The preferred frame rate is clamped into the aggregated upstream range, just as
                // the scale target is.
                return ConstraintUtility.Clamp(targetOutputFrameRate, this.MinOutputFrameRate, this.MaxOutputFrameRate);
            }
            protected set {
				this._TargetOutputFrameRate = value;
            }
        }

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedSize {
            get {
				return (this.OverConstrainedInputSize || this.OverConstrainedOutputSize);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputSize {
            get {
                // Size conflicts are judged on the aggregated Size values. Width and height are
                // also exposed separately through OverConstrainedInputWidth and
                // OverConstrainedInputHeight.
                return ConstraintUtility.OverConstrained(this.MinInputSize, this.MaxInputSize);
            }
        }
        /// <summary>
        /// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedOutputSize {
            get {
				return ConstraintUtility.OverConstrained(this.MinOutputSize, this.MaxOutputSize);
            }
        }
		
        /// <summary>
		/// Gets or sets the minimum size the downstream input will support.
        /// </summary>
        public virtual Size MinInputSize { 
            get {
				// Sizes are folded the same way as scales, through the Size overloads of
				// ConstraintUtility. A null size stands for "no limit".
				Size minInputSize = this._MinInputSize;
                foreach (IVideoInput input in this.Outputs) {
					minInputSize = ConstraintUtility.Max(minInputSize, input.MinInputSize);
                }
				return minInputSize;
            }
            protected set {
				this._MinInputSize = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum size the downstream input will support.
		/// </summary>
		public virtual Size MaxInputSize { 
            get {
				Size maxInputSize = this._MaxInputSize;
                foreach (IVideoInput input in this.Outputs) {
					maxInputSize = ConstraintUtility.Min(maxInputSize, input.MaxInputSize);
                }
				return maxInputSize;
            }
            protected set {
				this._MaxInputSize = value;
            }
        }
		/// <summary>
		/// Gets or sets the minimum size the upstream input will support.
		/// </summary>
		public virtual Size MinOutputSize { 
            get {
				Size minOutputSize = this._MinOutputSize;
                foreach (IVideoOutput output in this.Inputs) {
                    minOutputSize= ConstraintUtility.Max(minOutputSize, output.MinOutputSize);
                }
                return minOutputSize;
            }
            protected set {
				this._MinOutputSize = value;
            }
        }
		/// <summary>
		/// Gets or sets the maximum size the upstream input will support.
		/// </summary>
		public virtual Size MaxOutputSize { 
            get {
				Size maxOutputSize = this._MaxOutputSize;
                foreach (IVideoOutput output in this.Inputs) {
                    maxOutputSize = ConstraintUtility.Min(maxOutputSize, output.MaxOutputSize);
                }
                return maxOutputSize;
            }
            protected set {
				this._MaxOutputSize = value;
            }
        }
        /// <summary>
        /// Gets the preferred size (what would be sent downstream if there were no constraints).
        /// </summary>
        public virtual Size TargetOutputSize {
            get {
				Size targetOutputSize = this._TargetOutputSize;
                foreach (IVideoOutput input in this.Inputs) {
                    targetOutputSize = ConstraintUtility.Max(targetOutputSize, input.TargetOutputSize);
                }
                return ConstraintUtility.Clamp(targetOutputSize, this.MinOutputSize, this.MaxOutputSize);
            }
            protected set {
                this._TargetOutputSize = value;
            }
        }

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedWidth {
            get {
				return (this.OverConstrainedInputWidth || this.OverConstrainedOutputWidth);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputWidth {
            get {
				return ConstraintUtility.OverConstrained(this.MinInputWidth, this.MaxInputWidth);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedOutputWidth {
            get {
				return ConstraintUtility.OverConstrained(this.MinOutputWidth, this.MaxOutputWidth);
            }
        }

        /// <summary>
        /// Gets the minimum width the downstream input will support.
        /// </summary>
		public virtual int MinInputWidth {
            get {
                // Width is read from the aggregated size, so it reflects every downstream input,
                // not just this pipe's own field.
                return ConstraintUtility.GetWidth(this.MinInputSize);
            }
        }
        /// <summary>
        /// Gets the maximum width the downstream input will support.
		/// </summary>
		public virtual int MaxInputWidth {
            get {
                return ConstraintUtility.GetWidth(this.MaxInputSize);
            }
        }
		/// <summary>
		/// Gets the minimum width the upstream input will support.
		/// </summary>
		public virtual int MinOutputWidth {
            get {
                return ConstraintUtility.GetWidth(this.MinOutputSize);
            }
        }
		/// <summary>
		/// Gets the maximum width the upstream input will support.
		/// </summary>
		public virtual int MaxOutputWidth {
            get {
                return ConstraintUtility.GetWidth(this.MaxOutputSize);
            }
        }
        /// <summary>
        /// Gets the preferred width (what would be sent downstream if there were no constraints).
        /// </summary>
		public virtual int TargetOutputWidth {
            get {
                // This is read from TargetOutputSize, so the width is already clamped to the
                // output size range.
                return ConstraintUtility.GetWidth(this.TargetOutputSize);
            }
        }

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedHeight {
            get {
				return (this.OverConstrainedInputHeight || this.OverConstrainedOutputHeight);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputHeight {
            get {
				return ConstraintUtility.OverConstrained(this.MinInputHeight, this.MaxInputHeight);
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedOutputHeight {
            get {
				return ConstraintUtility.OverConstrained(this.MinOutputHeight, this.MaxOutputHeight);
            }
        }

        /// <summary>
        /// Gets the minimum height the downstream input will support.
        /// </summary>
		public virtual int MinInputHeight {
            get {
                // Height is read from the aggregated size, just as MinInputWidth is.
                return ConstraintUtility.GetHeight(this.MinInputSize);
            }
        }
        /// <summary>
        /// Gets the maximum height the downstream input will support.
		/// </summary>
		public virtual int MaxInputHeight {
            get {
                return ConstraintUtility.GetHeight(this.MaxInputSize);
            }
        }
		/// <summary>
		/// Gets the minimum height the upstream input will support.
		/// </summary>
		public virtual int MinOutputHeight {
            get {
                return ConstraintUtility.GetHeight(this.MinOutputSize);
            }
        }
		/// <summary>
		/// Gets the maximum height the upstream input will support.
		/// </summary>
		public virtual int MaxOutputHeight {
            get {
                return ConstraintUtility.GetHeight(this.MaxOutputSize);
            }
        }
        /// <summary>
        /// Gets the preferred height (what would be sent downstream if there were no constraints).
        /// </summary>
		public virtual int TargetOutputHeight {
            get {
                return ConstraintUtility.GetHeight(this.TargetOutputSize);
            }
        }

		/// <summary>
		/// The minimum encoding info accepted by this pipe (as input) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MinInputEncoding {
			get {
				// The scale, frame rate and size fields of the base result are overwritten with
				// this pipe's aggregated values. The returned info therefore reflects connected
				// neighbours, not only the stored fields. A null base result is returned
				// unchanged.
				EncodingInfo encodingInfo = base.MinInputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MinInputScale;
					encodingInfo.FrameRate = this.MinInputFrameRate;
                    encodingInfo.Size = this.MinInputSize;
				}
				return encodingInfo;
			}
			protected set {
				// The base is updated first, then the video-specific fields. A null value resets
				// them to the unconstrained markers: -1 for scale and frame rate, and null for
				// size.
				base.MinInputEncoding = value;
				if (value == null) {
					this.MinInputScale = -1;
					this.MinInputFrameRate = -1;
                    this.MinInputSize = null;
				}
				else {
					this.MinInputScale = value.Scale;
					this.MinInputFrameRate = value.FrameRate;
                    this.MinInputSize = value.Size;
				}
			}
		}
		/// <summary>
		/// The maximum encoding info accepted by this pipe (as input) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MaxInputEncoding {
			get {
				// This works like MinInputEncoding, but fills in the aggregated maximums.
				EncodingInfo encodingInfo = base.MaxInputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MaxInputScale;
					encodingInfo.FrameRate = this.MaxInputFrameRate;
                    encodingInfo.Size = this.MaxInputSize;
				}
				return encodingInfo;
			}
			protected set {
				// A null value clears the maximum scale, frame rate and size back to
				// unconstrained.
				base.MaxInputEncoding = value;
				if (value == null) {
					this.MaxInputScale = -1;
					this.MaxInputFrameRate = -1;
                    this.MaxInputSize = null;
				}
				else {
					this.MaxInputScale = value.Scale;
					this.MaxInputFrameRate = value.FrameRate;
                    this.MaxInputSize = value.Size;
				}
			}
		}
		/// <summary>
		/// The minimum encoding info accepted by this pipe (as output) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MinOutputEncoding {
			get {
				// The output-side values come from the upstream aggregation rather than the
				// downstream one.
				EncodingInfo encodingInfo = base.MinOutputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MinOutputScale;
					encodingInfo.FrameRate = this.MinOutputFrameRate;
                    encodingInfo.Size = this.MinOutputSize;
				}
				return encodingInfo;
			}
			protected set {
				// A null value clears the minimum output limits. A non-null value stores its
				// scale, frame rate and size as this pipe's own limits.
				base.MinOutputEncoding = value;
				if (value == null) {
					this.MinOutputScale = -1;
					this.MinOutputFrameRate = -1;
                    this.MinOutputSize = null;
				}
				else {
					this.MinOutputScale = value.Scale;
					this.MinOutputFrameRate = value.FrameRate;
                    this.MinOutputSize = value.Size;
				}
			}
		}
		/// <summary>
		/// The maximum encoding info accepted by this pipe (as output) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MaxOutputEncoding {
			get {
				// This works like MinOutputEncoding, but fills in the aggregated maximums.
				EncodingInfo encodingInfo = base.MaxOutputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MaxOutputScale;
					encodingInfo.FrameRate = this.MaxOutputFrameRate;
                    encodingInfo.Size = this.MaxOutputSize;
				}
				return encodingInfo;
			}
			protected set {
				base.MaxOutputEncoding = value;
				if (value == null) {
					this.MaxOutputScale = -1;
					this.MaxOutputFrameRate = -1;
                    this.MaxOutputSize = null;
				}
				else {
					this.MaxOutputScale = value.Scale;
					this.MaxOutputFrameRate = value.FrameRate;
                    this.MaxOutputSize = value.Size;
				}
			}
		}
		/// <summary>
		/// The target encoding info preferred by this pipe (as output) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo TargetOutputEncoding {
			get {
				// The target fields are the clamped results of the Target getters, not the raw
				// stored preferences.
				EncodingInfo encodingInfo = base.TargetOutputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.TargetOutputScale;
					encodingInfo.FrameRate = this.TargetOutputFrameRate;
                    encodingInfo.Size = this.TargetOutputSize;
				}
				return encodingInfo;
			}
			protected set {
				// A null value clears the stored target preferences to -1 and null.
				base.TargetOutputEncoding = value;
				if (value == null) {
					this.TargetOutputScale = -1;
					this.TargetOutputFrameRate = -1;
                    this.TargetOutputSize = null;
				}
				else {
					this.TargetOutputScale = value.Scale;
					this.TargetOutputFrameRate = value.FrameRate;
                    this.TargetOutputSize = value.Size;
				}
			}
		}

        /// <summary>
        /// Gets whether or not the specified output can handle frames from this pipe.
        /// </summary>
        /// <param name="output">An output.</param>
        /// <returns>
        /// Whether or not the output can process frames.
        /// </returns>
        protected override bool OutputCanProcessFrame(IVideoInput output) {
            // The base checks run first, so a rejection there short-circuits all the video checks.
            if (!base.OutputCanProcessFrame(output)) {
                return false;
            }

			// can the output handle this scale

			double maxDownstreamScale = this.MaxOutputScale;
			// This compares this pipe's output range with the output's accepted input range. For
			// example, if this pipe emits at most 0.5 and the output needs at least 0.75, the
			// frame is refused. A bound of -1 on either side disables its comparison.
			double minUpstreamScale = output.MinInputScale;
			if (
				minUpstreamScale != -1 &&
				maxDownstreamScale != -1 &&
				minUpstreamScale > maxDownstreamScale)
			{
				return false;
			}

			double minDownstreamScale = this.MinOutputScale;
			// This is the mirror check: the output's maximum must not fall below this pipe's
			// minimum.
			double maxUpstreamScale = output.MaxInputScale;
			if (
				maxUpstreamScale != -1 &&
				minDownstreamScale != -1 &&
				maxUpstreamScale < minDownstreamScale)
			{
				return false;
			}

            // can the output handle this frame rate

			double maxDownstreamFrameRate = this.MaxOutputFrameRate;
			// Frame rates are checked the same way as scales, including skipping any bound of -1.
			double minUpstreamFrameRate = output.MinInputFrameRate;
			if (
				minUpstreamFrameRate != -1 &&
				maxDownstreamFrameRate != -1 &&
				minUpstreamFrameRate > maxDownstreamFrameRate)
			{
				return false;
			}

			double minDownstreamFrameRate = this.MinOutputFrameRate;
			double maxUpstreamFrameRate = output.MaxInputFrameRate;
			if (
				maxUpstreamFrameRate != -1 &&
				minDownstreamFrameRate != -1 &&
				maxUpstreamFrameRate < minDownstreamFrameRate)
			{
				return false;
			}

			// can the output handle this size

            Size maxDownstreamSize = this.MaxOutputSize;
            Size minUpstreamSize = output.MinInputSize;
            // Both sizes must be present to compare. Width and height are then tested
            // independently, and each axis is skipped when either value is -1.
            if (minUpstreamSize != null && maxDownstreamSize != null) {
                if (
                    minUpstreamSize.Width != -1 &&
                    maxDownstreamSize.Width != -1 &&
                    minUpstreamSize.Width > maxDownstreamSize.Width) {
                    return false;
                }
                if (
                    minUpstreamSize.Height != -1 &&
                    maxDownstreamSize.Height != -1 &&
                    minUpstreamSize.Height > maxDownstreamSize.Height) {
                    return false;
                }
            }

            Size minDownstreamSize = this.MinOutputSize;
            // The output's maximum size must reach this pipe's minimum on each axis, or the frame
            // is refused.
            Size maxUpstreamSize = output.MaxInputSize;
            if (maxUpstreamSize != null && minDownstreamSize != null) {
                if (
                    maxUpstreamSize.Width != -1 &&
                    minDownstreamSize.Width != -1 &&
                    maxUpstreamSize.Width < minDownstreamSize.Width) {
                    return false;
                }
                if (
                    maxUpstreamSize.Height != -1 &&
                    minDownstreamSize.Height != -1 &&
                    maxUpstreamSize.Height < minDownstreamSize.Height) {
                    return false;
                }
            }

            // This point is reached only when no scale, frame rate or size range is disjoint from
            // the output's.
            return true;
        }

    }

}
