using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Abstract class for media tracks.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaTrackBase : Dynamic, IMediaTrack
	{
		/// <summary>
		/// Fires when the track has started.
		/// </summary>
		public abstract event Action0 OnStarted;

		/// <summary>
		/// Fires when the track has stopped.
		/// </summary>
		public abstract event Action0 OnStopped;

		/// <summary>
		/// Fires when the track has been destroyed.
		/// </summary>
		public abstract event Action0 OnDestroyed;

		/// <summary>
		/// Get a list of source inputs.
		/// </summary>
		public abstract Future<SourceInput[]> GetSourceInputs();

		/// <summary>
		/// Get a list of sink outputs.
		/// </summary>
		public abstract Future<SinkOutput[]> GetSinkOutputs();

		/// <summary>
		/// Get or set the current source input.
		/// </summary>
		public abstract SourceInput SourceInput { get; set; }

		/// <summary>
		/// Get or set the current sink output.
		/// </summary>
		public abstract SinkOutput SinkOutput { get; set; }

		/// <summary>
		/// Change the current source input.
		/// </summary>
		/// <param name="sourceInput">The new source input.</param>
		/// <returns>A future that resolves after the source input is changed.</returns>
		public abstract Future<object> ChangeSourceInput(SourceInput sourceInput);

		/// <summary>
		/// Change the current sink output.
		/// </summary>
		/// <param name="sinkOutput">The new sink output.</param>
		/// <returns>A future that resolves after the sink output is changed.</returns>
		public abstract Future<object> ChangeSinkOutput(SinkOutput sinkOutput);

		/// <summary>
		/// Get or set whether muted.
		/// </summary>
		public abstract bool Muted { get; set; }

		/// <summary>
		/// Destroy the media track.
		/// </summary>
		/// <returns>True if successful, false otherwise.</returns>
		public abstract bool Destroy();
	}
}
