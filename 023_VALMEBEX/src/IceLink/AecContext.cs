using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An AEC context ties together an <c>AecPipe</c> and an <c>AudioMixer</c>
	/// to provide AEC behavior. Include an instance of this class in your media
	/// chain to apply AEC.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class AecContext
	{
		private bool Destroyed;

		/// <summary>
		/// Gets the configuration used by the underlying processor.
		/// </summary>
		public AudioConfig Config
		{
			get { return Processor.Config; }
		}

		/// <summary>
		/// Gets the underlying processor instance for this context.
		/// </summary>
		public AecPipe Processor { get; private set; }

		/// <summary>
		/// Gets the output mixer instance for this context.
		/// </summary>
		public AudioPipe OutputMixer { get; private set; }

		/// <summary>
		/// Gets the output mixer sink instance for this context.
		/// </summary>
		public AudioSink OutputMixerSink { get; private set; }

		/// <summary>
		/// Gets the underlying track for the output mixer pipe.
		/// </summary>
		internal AudioTrack OutputTrack { get; private set; }

		/// <summary>
		/// Creates an instance of <c>AecContext</c>.
		/// </summary>
		public AecContext()
		{
			// Order matters: the sink and mixer are built from the processor's config, so the
			// processor must exist first.
			Processor = CreateProcessor();
			if (Processor == null)
			{
				throw new Exception("AEC processor cannot be null.");
			}

			OutputMixerSink = CreateOutputMixerSink(Processor.Config);
			if (OutputMixerSink == null)
			{
				throw new Exception("AEC output mixer sink cannot be null.");
			}

			OutputMixer = CreateOutputMixer(Processor.Config);
			if (OutputMixer == null)
			{
				throw new Exception("AEC output mixer cannot be null.");
			}
			
			// The mixer feeds the sink; marking the track persistent keeps it alive while other
			// tracks come and go.
			OutputTrack = new AudioTrack(OutputMixer).Next(OutputMixerSink);
			OutputTrack.Persistent = true;
			// The processor is given the mixer sink as its speaker reference, so echo is cancelled
			// against what is actually played.
			Processor.Speaker = OutputMixerSink;
		}

		/// <summary>
		/// To customize the AEC processor in this context, supply an
		/// overridding implementation of this method.
		/// </summary>
		/// <returns>The created AEC processor object.</returns>
		protected abstract AecPipe CreateProcessor();

		/// <summary>
		/// To customize the AEC output mixer sink in this context, supply
		/// an overridding implementation of this method.
		/// </summary>
		/// <param name="config">The associated configuration.</param>
		/// <returns>The created sink object.</returns>
		protected abstract AudioSink CreateOutputMixerSink(AudioConfig config);

		/// <summary>
		/// To customize the AEC output mixer in this context, supply an
		/// overridding implementation of this method.
		/// </summary>
		/// <param name="config">The associated configuration.</param>
		/// <returns>The created output mixer object.</returns>
		protected virtual AudioPipe CreateOutputMixer(AudioConfig config)
		{
			return new AudioMixer(config);
		}

		private object DestroyLock = new object();

		/// <summary>
		/// Destroys the <c>AecContext</c>, shutting down internal audio
		/// processing. This is a destructive operation and any attempts to
		/// use the underlying instance afterwards may result in undefined
		/// behavior.
		/// </summary>
		public bool Destroy()
		{
			// Only the flag check is locked, so exactly one caller proceeds to teardown and later
			// calls return false.
			lock (DestroyLock)
			{
				if (Destroyed)
				{
					return false;
				}
				Destroyed = true;
			}

			// destroy the processor
			Processor.Destroy();

			// destroy the output track
			OutputTrack.Destroy();

			return true;
		}
	}
}
