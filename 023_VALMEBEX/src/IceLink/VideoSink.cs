using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	/// <summary>
	/// Renders captured video to a surface.
	/// </summary>
	[ComVisible(true)]
	public abstract class VideoSink : MediaSink<IVideoOutput, IVideoOutputCollection, IVideoInput, VideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat>, IVideoInput {

		/// <summary>
		/// A sink starts unconstrained: null size and -1 scale and frame rate. These are the same
		/// markers VideoPipe uses.
		/// </summary>
		private Size _MinInputSize = null;
        private Size _MaxInputSize = null;

		private double _MinInputScale = -1;
		private double _MaxInputScale = -1;
		private double _MinInputFrameRate = -1;
		private double _MaxInputFrameRate = -1;

		/// <summary>
		/// Creates a new video sink.
		/// </summary>
		public VideoSink() {
        }

        /// <summary>
        /// Creates a new video sink.
        /// </summary>
        /// <param name="inputFormat">The input format.</param>
        public VideoSink(VideoFormat inputFormat)
            : base(inputFormat) {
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
		/// Gets whether or not this video sink is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public override bool OverConstrainedInput {
			// A sink has only an input side. This combines the base check with scale, frame rate
			// and size conflicts on that side.
			get {
				return (
					base.OverConstrainedInput ||
					this.OverConstrainedInputScale ||
					this.OverConstrainedInputFrameRate ||
					this.OverConstrainedInputSize);
			}
		}

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public virtual bool OverConstrainedScale {
            get {
				// With no output side, scale over-constraint reduces to the input check alone. The
				// property is virtual so a subclass can widen it.
				return this.OverConstrainedInputScale;
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputScale {
            get {
				// This compares the sink's own minimum and maximum directly, because a sink has no
				// downstream inputs to aggregate.
				return ConstraintUtility.OverConstrained(this.MinInputScale, this.MaxInputScale);
            }
        }

		/// <summary>
		/// Gets or sets the minimum scale the downstream input will support.
		/// </summary>
		public virtual double MinInputScale { 
			get {
				// The stored value is returned without folding in any connections, unlike
				// VideoPipe. The sink ends the chain.
				return this._MinInputScale;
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
				return this._MaxInputScale;
			}
			protected set {
				this._MaxInputScale = value;
			}
		}

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public virtual bool OverConstrainedFrameRate {
            get {
				// Frame rate over-constraint is judged on the input side only.
				return this.OverConstrainedInputFrameRate;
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
		/// Gets or sets the minimum frame rate the downstream input will support.
        /// </summary>
        public virtual double MinInputFrameRate {
            get {
				return this._MinInputFrameRate;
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
				return this._MaxInputFrameRate;
			}
			protected set {
				this._MaxInputFrameRate = value;
			}
		}
        
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public virtual bool OverConstrainedSize {
			get {
				// Size over-constraint is judged on the input side only.
				return this.OverConstrainedInputSize;
            }
        }
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputSize {
			get {
                return ConstraintUtility.OverConstrained(this.MinInputSize, this.MaxInputSize);
            }
        }
		
        /// <summary>
		/// Gets or sets the minimum size the downstream input will support.
        /// </summary>
        public virtual Size MinInputSize {
            get {
				// The value is returned as stored. Null means no minimum size.
				return this._MinInputSize;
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
				return this._MaxInputSize;
			}
			protected set {
				this._MaxInputSize = value;
			}
		}

		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public virtual bool OverConstrainedWidth {
			get {
				return this.OverConstrainedInputWidth;
			}
		}
		/// <summary>
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputWidth {
			get {
				// Width is derived from the stored sizes through GetWidth, so it has no separate
				// backing field.
				return ConstraintUtility.OverConstrained(this.MinInputWidth, this.MaxInputWidth);
			}
		}

        /// <summary>
        /// Gets the minimum width the downstream input will support.
        /// </summary>
		public virtual int MinInputWidth {
            get {
                // Width is taken from the stored minimum size.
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
		/// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public virtual bool OverConstrainedHeight {
			get {
				return this.OverConstrainedInputHeight;
			}
		}
        /// <summary>
        /// Gets whether or not this edge is over-constrained (unable to reconcile input and output constraints).
		/// </summary>
		public bool OverConstrainedInputHeight {
            get {
				// Height is derived from the stored sizes through GetHeight, just as width is.
				return ConstraintUtility.OverConstrained(this.MinInputHeight, this.MaxInputHeight);
            }
        }

        /// <summary>
        /// Gets the minimum height the downstream input will support.
        /// </summary>
		public virtual int MinInputHeight {
            get {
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
		/// The minimum encoding info accepted by this sink (as input) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MinInputEncoding {
			get {
				// The base result's scale, frame rate and size are replaced with the sink's own
				// stored limits. A null base result is returned unchanged.
				EncodingInfo encodingInfo = base.MinInputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MinInputScale;
					encodingInfo.FrameRate = this.MinInputFrameRate;
                    encodingInfo.Size = this.MinInputSize;
				}
				return encodingInfo;
			}
			protected set {
				// The base is set first. A null value resets the sink's minimums to -1 and null,
				// so they read as unconstrained.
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
		/// The maximum encoding info accepted by this sink (as input) in the downstream direction in isolation.
		/// <para>For internal use only.</para>
		/// </summary>
		public override EncodingInfo MaxInputEncoding {
			get {
				// This works like MinInputEncoding, but fills in the sink's stored maximums.
				EncodingInfo encodingInfo = base.MaxInputEncoding;
				if (encodingInfo != null) {
					encodingInfo.Scale = this.MaxInputScale;
					encodingInfo.FrameRate = this.MaxInputFrameRate;
                    encodingInfo.Size = this.MaxInputSize;
				}
				return encodingInfo;
			}
			protected set {
				// A null value clears the sink's maximum limits. Otherwise they are copied from
				// the value's scale, frame rate and size.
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

	}
}
