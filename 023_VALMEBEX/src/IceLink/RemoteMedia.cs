using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a collection of remote media tracks. Each local media track
	/// has a corresponding remote media track.
	/// NOTE: Direct use of this class is discouraged. Please use the more
	/// specific <see cref="AVRemoteMedia"/>, <see cref="AudioVideoRemoteMedia"/>,
	/// <see cref="AudioRemoteMedia"/>, or <see cref="VideoRemoteMedia"/> classes.
	/// </summary>
	[ComVisible(true)]
	public class RemoteMedia : Media<AudioTrack, VideoTrack>, IRemoteMedia<AudioTrack, VideoTrack>, IMedia<AudioTrack, VideoTrack>
	{
		/// <summary>
		/// Get a list of audio sink outputs.
		/// </summary>
		/// <returns>A future that resolves with a list of audio sink outputs.</returns>
		public Future<SinkOutput[]> GetAudioSinkOutputs()
		{
			// With no audio track, this resolves with an empty list rather than rejecting. The
			// Change methods below reject instead.
			if (AudioTrack != null)
			{
				return AudioTrack.GetSinkOutputs();
			}
			else
			{
				var future = new Promise<SinkOutput[]>();
				future.Resolve(new SinkOutput[] { });
				return future;
			}
		}

		/// <summary>
		/// Get a list of video sink outputs.
		/// </summary>
		/// <returns>A future that resolves with a list of video sink outputs.</returns>
		public Future<SinkOutput[]> GetVideoSinkOutputs()
		{
			if (VideoTrack != null)
			{
				return VideoTrack.GetSinkOutputs();
			}
			else
			{
				var future = new Promise<SinkOutput[]>();
				future.Resolve(new SinkOutput[] { });
				return future;
			}
		}

		/// <summary>
		/// Get or set the current audio sink output.
		/// </summary>
		public SinkOutput AudioSinkOutput
		{
			get
			{
				// Reads the track once into a local, so the null check and the use refer to the
				// same track.
				var audioTrack = AudioTrack;
				return audioTrack != null ? audioTrack.SinkOutput : null;
			}
			set
			{
				var audioTrack = AudioTrack;
				// With no audio track, the assignment is silently dropped.
				if (audioTrack != null)
				{
					audioTrack.SinkOutput = value;
				}
			}
		}

		/// <summary>
		/// Get or set the current video sink output.
		/// </summary>
		public SinkOutput VideoSinkOutput
		{
			get
			{
				// Same single-read pattern as the audio getter.
				var videoTrack = VideoTrack;
				return videoTrack != null ? videoTrack.SinkOutput : null;
			}
			set
			{
				var videoTrack = VideoTrack;
				// With no video track, the assignment is silently dropped.
				if (videoTrack != null)
				{
					videoTrack.SinkOutput = value;
				}
			}
		}

		/// <summary>
		/// Change the current audio sink output.
		/// </summary>
		/// <param name="audioSinkOutput">The new audio sink output.</param>
		/// <returns>A future that resolves after the audio sink output is changed.</returns>
		public Future<object> ChangeAudioSinkOutput(SinkOutput audioSinkOutput)
		{
			if (AudioTrack != null)
			{
				return AudioTrack.ChangeSinkOutput(audioSinkOutput);
			}
			else
			{
				// Rejects rather than resolving, so callers learn the change did not happen.
				var future = new Promise<object>();
				future.Reject(new System.Exception("No audio track."));
				return future;
			}
		}

		/// <summary>
		/// Change the current video sink output.
		/// </summary>
		/// <param name="videoSinkOutput">The new video sink output.</param>
		/// <returns>A future that resolves after the video sink output is changed.</returns>
		public Future<object> ChangeVideoSinkOutput(SinkOutput videoSinkOutput)
		{
			if (VideoTrack != null)
			{
				return VideoTrack.ChangeSinkOutput(videoSinkOutput);
			}
			else
			{
				var future = new Promise<object>();
				future.Reject(new System.Exception("No video track."));
				return future;
			}
		}

		/// <summary>
		/// Get the first audio sink.
		/// </summary>
		public AudioSink AudioSink
		{
			get
			{
				var audioSinks = AudioSinks;
				// The first sink of a fresh snapshot, or null when no audio track has a sink.
				return audioSinks != null && audioSinks.Length > 0 ? audioSinks[0] : null;
			}
		}

		/// <summary>
		/// Get a snapshot of the current audio sinks.
		/// </summary>
		public AudioSink[] AudioSinks
		{
			get
			{
				// Tracks without a sink are skipped, so indexes here do not line up with track
				// indexes.
				var sinks = new System.Collections.Generic.List<AudioSink>();
				foreach (var audioTrack in AudioTracks)
				{
					if (audioTrack.Sink != null)
					{
						sinks.Add(audioTrack.Sink);
					}
				}
				return sinks.ToArray();
			}
		}

		/// <summary>
		/// Get the first video sink.
		/// </summary>
		public VideoSink VideoSink
		{
			get
			{
				var videoSinks = VideoSinks;
				// The first sink of a fresh snapshot, or null when no video track has a sink.
				return videoSinks != null && videoSinks.Length > 0 ? videoSinks[0] : null;
			}
		}

		/// <summary>
		/// Get a snapshot of the current video sinks.
		/// </summary>
		public VideoSink[] VideoSinks
		{
			get
			{
				var sinks = new System.Collections.Generic.List<VideoSink>();
				foreach (var videoTrack in VideoTracks)
				{
					if (videoTrack.Sink != null)
					{
						sinks.Add(videoTrack.Sink);
					}
				}
				return sinks.ToArray();
			}
		}

		/// <summary>
		/// Get a snapshot of the current media sinks.
		/// </summary>
		public MediaSinkBase[] MediaSinks
		{
			get
			{
				var sinks = new System.Collections.Generic.List<MediaSinkBase>();
				// Audio sinks come first, then video sinks. The array is a new copy on each get.
				sinks.AddRange(AudioSinks);
				sinks.AddRange(VideoSinks);
				return sinks.ToArray();
			}
		}

		/// <summary>
		/// Create the audio track collection.
		/// </summary>
		/// <returns>A list of audio tracks.</returns>
		protected override System.Collections.Generic.List<AudioTrack> CreateAudioTrackCollection()
		{
			// A plain list. Callers get arrays through ArrayFromAudioTracks, which copies it.
			return new System.Collections.Generic.List<AudioTrack>();
		}

		/// <summary>
		/// Create the video track collection.
		/// </summary>
		/// <returns>A list of video tracks.</returns>
		protected override System.Collections.Generic.List<VideoTrack> CreateVideoTrackCollection()
		{
			return new System.Collections.Generic.List<VideoTrack>();
		}

		/// <summary>
		/// Create an audio track array.
		/// </summary>
		/// <param name="tracks">A track list.</param>
		/// <returns>An array of tracks.</returns>
		protected override AudioTrack[] ArrayFromAudioTracks(System.Collections.Generic.List<AudioTrack> tracks)
		{
			return tracks.ToArray();
		}

		/// <summary>
		/// Create a video track array.
		/// </summary>
		/// <param name="tracks">A track list.</param>
		/// <returns>An array of tracks.</returns>
		protected override VideoTrack[] ArrayFromVideoTracks(System.Collections.Generic.List<VideoTrack> tracks)
		{
			return tracks.ToArray();
		}
	}
}
