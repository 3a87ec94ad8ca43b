using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides media functionality.
    /// </summary>
	/// <threadsafety instance="true" />
    /// <module>Intermediaries</module>
	[ComVisible(true)]
	public class Media : MediaBase
	{
        /// <summary>
        /// Each list is guarded by a lock on itself.
        /// </summary>
        private List<AudioTrack> _AudioTracks = new List<AudioTrack>();
        private List<VideoTrack> _VideoTracks = new List<VideoTrack>();

        /// <summary>
        /// Gets the audio tracks.
        /// </summary>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 3/Collaboration/Wpf/CollaborationConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/Collaboration/WindowsPhone/CollaborationConnectionPage.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/Collaboration/Xaml/Shared/CollaborationConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Wpf/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/WindowsPhone/GeoStreamingConnectionPage.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Xaml/Shared/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioTrackToggle" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrackToggle" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="VideoTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Printing/Video/Windows/VideoPrintForm.cs" region="AudioTrack" lang="CS" title="Winforms" />
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Wpf/Listener.xaml.cs" region="Media2" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/WindowsPhone/ListenerPage.xaml.cs" region="Media2" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Xaml/Shared/Listener.xaml.cs" region="Media2" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="VideoTrack" lang="CS" title="Winforms | Wpf" />
		public override AudioTrack[] AudioTracks
        {
            // Returns a copy, so iterating the result stays valid even if tracks are added or
            // removed at the same time.
            get { lock (_AudioTracks) { return _AudioTracks.ToArray(); } }
        }

		/// <summary>
		/// Gets the video tracks.
		/// </summary>
		/// <module name="Intermediaries" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Wpf/GeoStreamingConnection.xaml.cs" region="CameraVideoCommand" lang="CS" title="Winforms | Wpf" />
		public override VideoTrack[] VideoTracks
        {
			get { lock (_VideoTracks) { return _VideoTracks.ToArray(); } }
        }

        /// <summary>
        /// Adds an audio track to the current one.
        /// </summary>
        /// <param name="audioTrack">Audio track to add.</param>
		/// <exception cref="VALMEBEX.Exception">
		/// Thrown if the audio track is null.
		/// </exception>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioVideoProcessorPipe" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="AudioAddTrack" lang="CS" title="Winforms | Wpf" />
		public virtual void AddAudioTrack(AudioTrack audioTrack)
        {
            // No null or duplicate check is made here. The same track can be added twice and will
            // then be destroyed twice.
            lock (_AudioTracks) { _AudioTracks.Add(audioTrack); }
        }

        /// <summary>
        /// Adds a video track to the current one.
        /// </summary>
        /// <param name="videoTrack">Video track to add.</param>
		/// <exception cref="VALMEBEX.Exception">
		/// Thrown if the video track is null.
		/// </exception>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioVideoProcessorPipe" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="VideoAddTrack" lang="CS" title="Winforms | Wpf" />
		public virtual void AddVideoTrack(VideoTrack videoTrack)
        {
            lock (_VideoTracks) { _VideoTracks.Add(videoTrack); }
        }

        /// <summary>
        /// Removes an audio track from the current stream.
        /// </summary>
        /// <param name="audioTrack">Audio track to remove.</param>
		/// <exception cref="VALMEBEX.Exception">
		/// Thrown if the audio track does not exist.
		/// </exception>
        /// <module>Intermediaries</module>
        public virtual bool RemoveAudioTrack(AudioTrack audioTrack)
        {
            // Returns false if the track was not present, rather than throwing. Only the first
            // matching entry is removed.
            lock (_AudioTracks) { return _AudioTracks.Remove(audioTrack); }
        }

        /// <summary>
        /// Removes a video track from the current stream.
        /// </summary>
        /// <param name="videoTrack">Video track to remove.</param>
		/// <exception cref="VALMEBEX.Exception">
		/// Thrown if the video track does not exist.
		/// </exception>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioVideoProcessorPipe" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioVideoProcessorPipe" lang="CS" title="Winforms | Wpf" />
		public virtual bool RemoveVideoTrack(VideoTrack videoTrack)
        {
            lock (_VideoTracks) { return _VideoTracks.Remove(videoTrack); }
        }

		/// <summary>
		/// Cleans up the current media.
		/// </summary>
		/// <module name="Intermediaries" />
		/// <example source="Media/Chats/Case 3/Collaboration/Wpf/CollaborationConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Wpf/GeoStreamingConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 4/Pinboard/Wpf/PinboardConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Wpf/Listener.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/WindowsPhone/ListenerPage.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Xaml/Shared/Listener.xaml.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="CloseReset" lang="CS" title="Winforms | Wpf" />
		public virtual void Destroy()
		{
			// Tracks are destroyed but not removed, so AudioTracks and VideoTracks still return
			// them afterwards.
			foreach (var audioTrack in AudioTracks) audioTrack.Destroy();
			foreach (var videoTrack in VideoTracks) videoTrack.Destroy();
		}
	}
}
