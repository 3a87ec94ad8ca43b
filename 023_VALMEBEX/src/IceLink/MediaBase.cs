using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides media functionality base.
    /// </summary>
	/// <threadsafety instance="true" />
    /// <module>Intermediaries</module>
	[ComVisible(true)]
	public abstract class MediaBase : Dynamic
	{		
		/// <summary>
		/// A 32-character hex ID generated once per instance and never reassigned.
		/// </summary>
		private String _Id = Guid.NewGuid().ToString().Replace("-", "");

		/// <summary>
		/// Gets the Media Id.
		/// </summary>
		/// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 3/Collaboration/Wpf/CollaborationConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/Collaboration/WindowsPhone/CollaborationConnectionPage.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/Collaboration/Xaml/Shared/CollaborationConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Wpf/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/WindowsPhone/GeoStreamingConnectionPage.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/GeoStreaming/Xaml/Shared/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="Targets" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Wpf/Defines.cs" region="Media" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/WindowsPhone/DefinesPage.cs" region="Media" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Xaml/Shared/Defines.cs" region="Media" lang="CS" title="Winforms | Wpf" />
		public String Id
		{
			get { return _Id; }
		}

		/// <summary>
		/// Gets the audio tracks.
		/// </summary>
		/// <module name="Intermediaries" />
		public abstract AudioTrack[] AudioTracks { get; }

		/// <summary>
        /// Gets the audio track associated with this feed.
        /// </summary>
        /// <remarks>Starting the stream also starts the local tracks.</remarks>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioTrackToggle" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Printing/Video/Windows/VideoPrintForm.cs" region="AudioTrack" lang="CS" title="Winforms" />
		public AudioTrack AudioTrack
        {
            get
            {
                // Returns the first track, or the default value when there are none, according to
                // the Utility helper's name.
                return Utility.FirstOrDefault(AudioTracks);
            }
        }

		/// <summary>
        /// Gets or sets whether both the audio and the video tracks are muted.
        /// </summary>
        /// <module>Intermediaries</module>
        /// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="AudioTrackToggle" lang="CS" title="Winforms | Wpf" />
        /// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrackToggle" lang="CS" title="Winforms | Wpf" />
        public bool Muted
        {
            get
            {
                foreach (var audioTrack in AudioTracks)
                {
                    // Muted is true if any audio or video track is muted, not only when all are.
                    // With no tracks it reads false.
                    if (audioTrack.Muted) return true;
                }
                foreach (var videoTrack in VideoTracks)
                {
                    if (videoTrack.Muted) return true;
                }
                return false;
            }
            set
            {
                // Setting Muted applies the value to every existing track. Tracks added later are
                // not affected.
                foreach (var audioTrack in AudioTracks) audioTrack.Muted = value;
                foreach (var videoTrack in VideoTracks) videoTrack.Muted = value;
            }
        }

		/// <summary>
        /// Gets or sets the audio track 'muted' value.
        /// </summary>
        /// <module>Intermediaries</module>
		public bool AudioMuted
		{
			get
			{
				foreach (var audioTrack in AudioTracks)
				{
					// Reads true if any audio track is muted.
					if (audioTrack.Muted) return true;
				}
				return false;
			}
			set
			{
				foreach (var audioTrack in AudioTracks) audioTrack.Muted = value;
			}
		}

		/// <summary>
		/// Gets or sets the recording audio state.
		/// </summary>
		/// <module name="Intermediaries" />
		/// <example source="Media/File Recording/Audio/Wpf/AudioRecordingConnection.xaml.cs" region="StreamSetup" lang="CS" title="Media" />
		public bool IsRecordingAudio
		{
			get;
			protected set;
		}

		/// <summary>
		/// Gets or sets the recording video state.
		/// </summary>
		/// <module name="Intermediaries" />
		/// <example source="Media/File Recording/Video/Wpf/VideoRecordingConnection.xaml.cs" region="StreamSetup" lang="CS" title="Media" />
		public bool IsRecordingVideo
		{
			get;
			protected set;
		}

		/// <summary>
		/// Gets the video tracks.
		/// </summary>
		/// <module>Intermediaries</module>
		public abstract VideoTrack[] VideoTracks { get; }

		/// <summary>
        /// Gets the video track.
        /// </summary>
        /// <remarks>Starting the stream also starts the local tracks.</remarks>
        /// <module>Intermediaries</module>
		/// <example source="Chats/Media Collaboration/Multiple Relays/Wpf/Media2MediaConnection.xaml.cs" region="CreateMedia" lang="CS" title="Winforms | Wpf" />
		/// <example source="Chats/Media Collaboration/Multiple Relays/WindowsPhone/Media2MediaConnectionPage.xaml.cs" region="CreateMedia" lang="CS" title="Winforms | Wpf" />
		/// <example source="Chats/Media Collaboration/Multiple Relays/Xaml/Shared/Media2MediaConnection.xaml.cs" region="CreateMedia" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 3/Collaboration/Wpf/CollaborationConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrackToggle" lang="CS" title="Winforms | Wpf" />
		/// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="VideoTrack" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="LocalVideoTrack" lang="CS" title="Winforms | Wpf" />
		public VideoTrack VideoTrack
        {
            get
            {
                // Returns the first video track, or the default value when there are none.
                return Utility.FirstOrDefault(VideoTracks);
            }
        }

		/// <summary>
        /// Gets or sets the video track 'muted' value.
        /// </summary>
        /// <module>Intermediaries</module>
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="VideoTrackToggle" lang="CS" title="Winforms | Wpf" />
		public bool VideoMuted
		{
			get
			{
				foreach (var videoTrack in VideoTracks)
				{
					// Reads true if any video track is muted.
					if (videoTrack.Muted) return true;
				}
				return false;
			}
			set
			{
				foreach (var videoTrack in VideoTracks) videoTrack.Muted = value;
			}
		}
    }
}
