using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides a base for local media.
    /// </summary>
	/// <threadsafety instance="true" />
    /// <module>Intermediaries</module>
    /// <example source="Media/Audio/Qsound/Wpf/AudioConnection.cs" region="LocalMedia" lang="CS" title="Audio" />
    /// <example source="Media/Audio/WasApi/Wpf/AudioConnection.cs" region="LocalMedia" lang="CS" title="Audio" />
    /// <example source="Media/Chats/Case 3/GeoStreaming/Wpf/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/Chats/Case 3/GeoStreaming/WindowsPhone/GeoStreamingConnectionPage.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/Chats/Case 3/GeoStreaming/Xaml/Shared/GeoStreamingConnection.xaml.cs" region="MediaSetup" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="MediaSourcesSinks" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="AudioSourceSink" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/Chats/Case 5/Player/Player/PlayerConnection.xaml.cs" region="VideoSourceSink" lang="CS" title="Winforms | Wpf" />
    /// <example source="Media/LoudNoise/Desktop/AudioSpectrumAnalyzerForm.cs" region="LocalMedia" lang="CS" title="Audio | WtpF" />
    /// <example source="Media/Playback/Wav/Wpf/AudioConnection.cs" region="LocalMedia" lang="CS" title="Audio | WtpF" />
    /// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="HeaderProcessing" lang="CS" title="Winforms | Wpf" />
    /// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="MuxFec" lang="CS" title="Winforms | Wpf" />
    /// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="Step16" lang="CS" title="Winforms | Wpf" />
    /// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="Step8" lang="CS" title="Winforms | Wpf" />
	[ComVisible(true)]
	public abstract class LocalMediaBase<TLocalMedia> : Media
		where TLocalMedia : class
	{
		/// <summary>
		/// Starts the local media.
		/// </summary>
		/// <returns>Future resolved to a LocalMedia.</returns>
		/// <module>Intermediaries</module>
		/// <example source="Chats/Chat/Wpf/MainWindow.xaml.cs" region="StartLocalMedia" lang="CS" title="Chats" />
		/// <example source="Chats/Media Collaboration/Multiple Relays/Wpf/Media2MediaConnection.xaml.cs" region="StartLocalMedia" lang="CS" title="Winforms | Wpf" />
		/// <example source="Chats/Media Collaboration/Multiple Relays/WindowsPhone/Media2MediaConnectionPage.xaml.cs" region="StartLocalMedia" lang="CS" title="Winforms | Wpf" />
		/// <example source="Chats/Media Collaboration/Multiple Relays/Xaml/Shared/Media2MediaConnection.xaml.cs" region="StartLocalMedia" lang="CS" title="Winforms | Wpf" />
		public abstract Future<TLocalMedia> Start();
		
		/// <summary>
		/// Stops the local media.
		/// </summary>
		/// <returns>Future resolved to a LocalMedia.</returns>
		/// <module>Intermediaries</module>
		/// <example source="Chats/Chat/Wpf/MainWindow.xaml.cs" region="StopLocalMedia" lang="CS" title="Chats" />
		/// <example non_compile_check="true" />
		public abstract Future<TLocalMedia> Stop();
	}
}
