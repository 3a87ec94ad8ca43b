using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An audio branch class that merges multiple audio tracks into one
	/// new audio track.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class AudioBranch : MediaBranch<IAudioOutput, IAudioOutputCollection, IAudioInput, IAudioInputCollection, IAudioElement, AudioSource, AudioSink, AudioPipe, AudioTrack, AudioBranch, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat>, IAudioElement
	{
		/// <summary>
		/// The label of this audio input/output.
		/// </summary>
		public override string Label
		{
			get
			{
				return "Audio Branch";
			}
		}

		/// <summary>
		/// Creates an instance of <c>AudioBranch</c>.
		/// </summary>
		/// <param name="tracks">The tracks.</param>
		public AudioBranch(AudioTrack[] tracks)
			: base(tracks)
		{ }

		/// <summary>
		/// Converts from List to Array.
		/// </summary>
		/// <param name="tracks">The tracks.</param>
		protected override AudioTrack[] ArrayFromTracks(List<AudioTrack> tracks)
		{
			// Required by the generic base, which cannot create an array of the concrete track
			// type itself.
			return tracks.ToArray();
		}
	}
}
