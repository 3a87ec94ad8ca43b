using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
	/// Provides a data stream base.
	/// </summary>
    /// <threadsafety static="true" instance="true" />
	/// <module name="Core" />
	[ComVisible(true)]
	public abstract class DataStreamBase : Stream
	{
        /// <summary>
        /// Gets the stream label. Always "Data Stream".
        /// </summary>
        /// <remarks>Cannot set; this method will always return "Data Stream".</remarks>
		/// <module name="Core" />
        /// <example source="Media/Chats/Case 1/Collaboration/Collaboration/CollaborationConnection.xaml.cs" region="StreamSetup" lang="CS" title="media/chats/case 1/collaboration/collaboration/collaborationconnection.xaml.cs" />
        public override string Label
        {
            // Data streams ignore any configured label. Every instance reports the same fixed
            // text.
            get { return "Data Stream"; }
        }

		/// <summary>
		/// Gets the direction of a stream.
		/// </summary>
        /// <remarks>Cannot set; this method will always return "SendReceive".</remarks>
		/// <module name="Core" />
		public override StreamDirection Direction
		{
			get { return StreamDirection.SendReceive; }
		}

        /// <summary>
        /// Gets the direction of a stream from the local peer to the remote peer.
        /// </summary>
        /// <remarks>Cannot set; this method will always return "SendReceive".</remarks>
		/// <module name="Core" />
        public override StreamDirection LocalDirection
        {
            get { return StreamDirection.SendReceive; }
			set
			{
				// Assigning SendReceive is accepted and has no effect. Any other value throws, and
				// the getter never changes.
				if (!value.Equals(StreamDirection.SendReceive)) throw new Exception("Local direction other than SendReceieve for DataStreams is not currently supported.");
			}
        }

        /// <summary>
        /// Gets the direction of a stream from the remote peer to the local peer.
        /// </summary>
        /// <remarks>Cannot set; this method will always return "SendReceive".</remarks>
        /// <module name="Core" />
        /// <example source="Chats/Media Collaboration/Multiple Relays/Wpf/Media2MediaConnection.xaml.cs" region="Direction" lang="CS" title="chats/media collaboration/multiple relays/wpf/media2mediaconnection.xaml.cs" />
        /// <example source="Chats/Media Collaboration/Multiple Relays/WindowsPhone/Media2MediaConnectionPage.xaml.cs" region="Direction" lang="CS" title="chats/media collaboration/multiple relays/windowsphone/media2mediaconnectionpage.xaml.cs" />
        /// <example source="Chats/Media Collaboration/Multiple Relays/Xaml/Shared/Media2MediaConnection.xaml.cs" region="Direction" lang="CS" title="chats/media collaboration/multiple relays/xaml/shared/media2mediaconnection.xaml.cs" />
        protected override StreamDirection RemoteDirection
		{
			get { return StreamDirection.SendReceive; }
			set
			{
				// This mirrors LocalDirection. The remote direction is fixed, and only SendReceive
				// is accepted without an exception.
				if (value != StreamDirection.SendReceive) throw new Exception("Remote direction other than SendReceieve for DataStreams is not currently supported.");
			}
		}

		internal override StreamDirection DirectionCapabilities
		{
			get { return StreamDirection.SendReceive; }
		}

        /// <summary>
        /// Changes the StreamDirection of a stream. Default data streams
        /// do not support stream direction setting, so this method always
        /// returns an error.
        /// </summary>
        /// <param name="newDirection">New direction.</param>
        /// <returns>Error</returns>
        /// <module name="Core" />
		/// <example source="Desktop Sharing/Async/Wpf/Media2MediaConnection.xaml.cs" region="Step10" lang="CS" title="Desktop Sharing" />
		/// <example source="Media/Chats/Case 5/Player/Mobile/PlayerConnection.xaml.cs" region="TranscodingStream" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="Step9" lang="CS" title="Desktop Sharing" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Wpf/Listener.xaml.cs" region="Media8" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/WindowsPhone/ListenerPage.xaml.cs" region="Media8" lang="CS" title="Winforms | Wpf" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Xaml/Shared/Listener.xaml.cs" region="Media8" lang="CS" title="Winforms | Wpf" />
		/// <example source="Transcoding/Transcoder/Winforms/SenderForm.cs" region="Step11" lang="CS" title="Winforms | Wpf" />
        public override Error ChangeDirection(StreamDirection newDirection)
        {
            // This returns an Error rather than throwing, even when newDirection is already
            // SendReceive.
            return new Error(ErrorCode.DataStreamDirectionCannotBeChanged, new Exception("Changes to Stream Direction of Data Streams are not permitted."));
        }

        private DataChannelCollection _Channels = new DataChannelCollection();
		/// <summary>
		/// Gets the array of data channels for a stream.
		/// </summary>
		/// <module name="Core" />
		/// <example source="Data Connections/Data Channels/Desktop/DataChannelStream.cs" region="DataChannels" lang="CS" title="Data Channels" />
		public DataChannel[] Channels
        {
            get { return _Channels.Values; }
        }

        /// <overloads>Initializes an instance of the <see cref="DataStreamBase" /> class.</overloads>
        /// <summary>
        /// Initializes an instance of the <see cref="DataStreamBase" />
        /// class with passed arguments.
        /// </summary>
        /// <param name="channels">Channels to associate with this stream.</param>
        /// <module name="Core" />
		public DataStreamBase(DataChannel[] channels)
			: base(StreamType.Application)
        {
            // Channels are added through the collection's AddMany, so how null or duplicate
            // entries are handled depends on DataChannelCollection.
            _Channels.AddMany(channels);
        }
    }
}
