using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtp;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Generic base abstract class for streams.
	/// </summary>
	[ComVisible(true)]
	public abstract class MediaStreamBase :
		Stream,
		IMediaStream,
		IStream
	{
		#region Fields

		/// <summary>
		/// Assigned directly by the constructor and through the internal setter of
		/// LocalCanonicalName, so setting it raises no event.
		/// </summary>
		private string _LocalCanonicalName;

		private StreamDirection _LocalDirection;
		private StreamDirection _RemoteDirection;

		#endregion

		#region Properties

		/// <summary>
		/// Get or set whether the input is muted on this stream.
		/// </summary>
		public abstract bool InputMuted { get; set; }

		/// <summary>
		/// Get or set whether the output is muted on this stream.
		/// </summary>
		public abstract bool OutputMuted { get; set; }

		/// <summary>
		/// Get information about the control transport for this stream.
		/// </summary>
		public abstract TransportInfo ControlTransportInfo { get; }

		/// <summary>
		/// Get or set the simulcast mode.
		/// </summary>
		public abstract SimulcastMode SimulcastMode { get; set; }

		#endregion

		#region Abstract Methods

		/// <summary>
		/// Populate stream details.
		/// </summary>
		/// <param name="info">The info object.</param>
		protected abstract void PopulateInfo(MediaStreamInfo info);

		#endregion

		#region IMediaStream Members

		/// <summary>
		/// Get a label that can be used to describe this stream.
		/// </summary>
		public override string Label
		{
			get
			{
				// The label depends only on the stream Type. Any type not listed, including values
				// added to StreamType later, gets "Unknown Stream".
				switch (Type)
				{
					case StreamType.Audio:
						return "Audio Stream";
					case StreamType.Video:
						return "Video Stream";
					case StreamType.Application:
						return "Application Stream";
					case StreamType.Text:
						return "Text Stream";
					case StreamType.Message:
						return "Message Stream";
					default:
						return "Unknown Stream";
				}
			}
		}

		/// <summary>
		/// Extract a CNAME from the session description.
		/// </summary>
		/// <param name="mediaDescription">The media description.</param>
		/// <param name="isLocalDescription">Whether the media description is the local description (as opposed to the remote).</param>
		protected internal void ExtractCanonicalName(MediaDescription mediaDescription, bool isLocalDescription)
		{
			// The first ssrc attribute named CName wins. If there is none, cname stays null and
			// still overwrites any earlier canonical name for that side.
			var ssrcAttributes = mediaDescription.GetSsrcAttributes();
			string cname = null;
			foreach (var ssrcAttribute in ssrcAttributes)
			{
				if (ssrcAttribute.Name == SsrcAttributeName.CName)
				{
					cname = ssrcAttribute.Value;
					break;
				}
			}
			// The flag decides which side is updated; the other side's canonical name is left
			// alone.
			if (isLocalDescription)
			{
				LocalCanonicalName = cname;
			}
			else
			{
				RemoteCanonicalName = cname;
			}
		}

		/// <summary>
		/// Get the local canonical name.
		/// </summary>
		/// <remarks>
		///	This property is <c>null</c> until the stream is registered with
		///	a session.
		/// </remarks>
		public string LocalCanonicalName
		{
			get { return _LocalCanonicalName; }
			internal set { _LocalCanonicalName = value; }
		}

		/// <summary>
		/// Get the remote canonical name.
		/// </summary>
		/// <remarks>
		///	This property is <c>null</c> until the session is started and
		///	a session description is received.
		/// </remarks>
		public string RemoteCanonicalName { get; internal set; }

		/// <summary>
		/// Get or set the local bandwidth.
		/// </summary>
		public int LocalBandwidth { get; set; }

		/// <summary>
		/// Get the remote bandwidth.
		/// </summary>
		public int RemoteBandwidth { get; protected set; }

		/// <summary>
		/// Get or set whether the input is muted on this stream.
		/// </summary>
		public bool Muted { get { return InputMuted; } set { InputMuted = value; } }

		/// <summary>
		/// Get or set the remote encoding.
		/// </summary>
		public EncodingInfo RemoteEncoding { get; set; }

		/// <summary>
		/// Get or set the direction for the next negotiation.
		/// </summary>
		protected internal StreamDirection PendingLocalDirection
		{
			get { return _PendingLocalDirection; }
			set { _PendingLocalDirection = value; }
		}

		/// <summary>
		/// Starts as Inactive, so until ChangeDirection runs, the pending direction asks for no
		/// media.
		/// </summary>
		private StreamDirection _PendingLocalDirection = StreamDirection.Inactive;

		/// <summary>
		/// Get the direction for the stream (send-recv, send-only, recv-only, or inactive).
		/// </summary>
		public override StreamDirection Direction
		{
			// This is the effective direction seen from the local side, combining both ends. For
			// example, local SendReceive with remote ReceiveOnly gives SendOnly, and local
			// SendOnly with remote ReceiveOnly or SendReceive stays SendOnly.
			get
			{
				if (LocalDirection == StreamDirection.SendReceive)
				{
					if (RemoteDirection == StreamDirection.ReceiveOnly)
					{
						return StreamDirection.SendOnly;
					}
					else if (RemoteDirection == StreamDirection.SendOnly)
					{
						return StreamDirection.ReceiveOnly;
					}
					else
					{
						// Remote SendReceive, Inactive or Unset is returned unchanged when the
						// local side sends and receives.
						return RemoteDirection;
					}
				}
				else if (LocalDirection == StreamDirection.SendOnly)
				{
					if (RemoteDirection == StreamDirection.Inactive || RemoteDirection == StreamDirection.SendOnly)
					{
						return StreamDirection.Inactive;
					}
					else
					{
						return LocalDirection;
					}
				}
				else if (LocalDirection == StreamDirection.ReceiveOnly)
				{
					if (RemoteDirection == StreamDirection.Inactive || RemoteDirection == StreamDirection.ReceiveOnly)
					{
						return StreamDirection.Inactive;
					}
					else
					{
						return LocalDirection;
					}
				}
				else
				{
					// A local Unset or Inactive direction always yields Inactive, whatever the
					// remote side says.
					return StreamDirection.Inactive;
				}
			}
		}

		/// <summary>
		/// Change the local stream direction.
		/// </summary>
		/// <param name="newDirection">The new direction for the stream.</param>
		/// <returns><c>null</c> if the direction change succeeded synchronously.</returns>
		public override Error ChangeDirection(StreamDirection newDirection)
		{
			var errMsg = "An attempt has been made to modify exisiting media stream direction; however, existing stream capabilities do not support a new setting.";
			// The request is checked against DirectionCapabilities, not the current direction.
			// Inactive is always accepted. Any capability not listed here, such as SendReceive,
			// permits every new direction.
			if (DirectionCapabilities == StreamDirection.Inactive)
			{
				// do not bother throwing an error if the NewDirection is set 
				// to Inactive as that would be a No-op
				if (newDirection != StreamDirection.Inactive)
				{
					// cannot modify direction of a stream that is initialized
					// with direction set to 'Inactive'
					return new Error(ErrorCode.InvalidStreamDirectionChange, new Exception(errMsg));
				}
			}
			else if (DirectionCapabilities == StreamDirection.SendOnly)
			{
				if (newDirection != StreamDirection.Inactive && newDirection != StreamDirection.SendOnly)
				{
					// cannot modify direction of a stream initialized with
					// SendOnly capabilities and attempt to change direction to
					// Recv-only or Send+Recv
					return new Error(ErrorCode.InvalidStreamDirectionChange, new Exception(errMsg));
				}
			}
			else if (DirectionCapabilities == StreamDirection.ReceiveOnly)
			{
				if (newDirection != StreamDirection.Inactive && newDirection != StreamDirection.ReceiveOnly)
				{
					// cannot modify direction of a stream initialized with
					// RecvOnly capabilities and attempt to change direction to
					// Send-Only or SendRecv
					return new Error(ErrorCode.InvalidStreamDirectionChange, new Exception(errMsg));
				}
			}
			// The pending direction and the flag are written together under the lock, so code
			// holding the same lock never sees one without the other. The live Direction is
			// unchanged until the next negotiation applies them.
			lock (RenegotiationLock)
			{
				this.PendingLocalDirection = newDirection;
				this.RenegotiationPending = true;
			}
			// null means the request was accepted and queued; it does not mean the direction has
			// already changed.
			return null;
		}

		/// <summary>
		/// Get whether or not a renegotiation is pending following a call to
		///	<see cref="MediaStreamBase.ChangeDirection"/>.
		/// </summary>
		protected bool RenegotiationPending { get; set; }

		/// <summary>
		/// Local direction (send-recv, send-only, recv-only, or inactive).
		/// </summary>
		public override StreamDirection LocalDirection
		{
			get { return _LocalDirection; }
			set
			{
				// The effective direction is captured before the assignment, so the event fires
				// only when the combined Direction changes, not on every set.
				StreamDirection direction = Direction;
				_LocalDirection = value;
				if (direction != Direction)
				{
					RaiseDirectionChange();
				}
			}
		}

		/// <summary>
		/// Remote direction (unset, send-recv, send-only, recv-only, or inactive).
		/// </summary>
		public override StreamDirection RemoteDirection
		{
			get { return _RemoteDirection; }
			internal set
			{
				// Same rule as LocalDirection: a change to the remote value that leaves the
				// combined direction as it was raises no event.
				StreamDirection direction = Direction;
				_RemoteDirection = value;
				if (direction != Direction)
				{
					RaiseDirectionChange();
				}
			}
		}

		private object RenegotiationLock = new object();

		#endregion

		#region Obsolete Members

		/// <summary>
		/// This property is obsolete. Use <see cref="LocalCanonicalName"/> instead.
		///	Get the local canonical name.
		/// </summary>
		/// <remarks>
		///	This property is <c>null</c> until the session is started.
		/// </remarks>
		[Obsolete]
		public string CanonicalName
		{
			get
			{
				Log.Warn("Getting the value of MediaStream.CanonicalName is deprecated. Get the value of MediaStream.LocalCanonicalName instead.");
				return LocalCanonicalName;
			}
		}

		#endregion

		private Dictionary<string, object> _DisabledCodecs = new Dictionary<string, object>();

		/// <summary>
		/// Initialize the stream.
		/// </summary>
		/// <param name="type">The type of stream (Audio, Video, or Application).</param>
		public MediaStreamBase(StreamType type) :
			base(type)
		{
			// These go through the setters, so RaiseDirectionChange can run during construction if
			// the combined direction changes.
			LocalDirection = StreamDirection.Unset;
			RemoteDirection = StreamDirection.Unset;
			// -1 marks a bandwidth that has not been set or received yet.
			LocalBandwidth = -1;
			RemoteBandwidth = -1;

			// cname is set by the session on local streams at register
			if (Platform.Instance.SourceLanguage != SourceLanguage.TypeScript)
			{
				_LocalCanonicalName = Utility.GenerateId();
			}
		}

		/// <summary>
		/// Get or set a list of preferred codecs. Preferred codecs will be
		/// positioned at the top and their order will be respected.
		/// </summary>
		public string[] PreferredCodecs { get; set; }

		/// <summary>
		/// Get whether a specific codec name is disabled or not from being offered in a session description.
		/// </summary>
		/// <param name="name">The codec name.</param>
		/// <returns>True if disabled, false otherwise.</returns>
		public bool GetCodecDisabled(string name)
		{
			// Names are compared case-insensitively by lowering them, so "VP8" and "vp8" refer to
			// the same entry. A null name throws.
			var lowerName = name.ToLower();
			return _DisabledCodecs.ContainsKey(lowerName);
		}

		/// <summary>
		/// Set whether a specific codec name is disabled from being offered in a session description.
		/// </summary>
		/// <param name="name">The codec name.</param>
		/// <param name="disabled">True if disabled, false otherwise.</param>
		public void SetCodecDisabled(string name, bool disabled)
		{
			var lowerName = name.ToLower();
			if (disabled)
			{
				// The dictionary is used as a set and the stored value is never read. Disabling
				// twice is harmless, and enabling a name that is not disabled does nothing.
				_DisabledCodecs[lowerName] = new object();
			}
			else
			{
				_DisabledCodecs.Remove(lowerName);
			}
		}

		/// <summary>
		/// Get stream information.
		/// </summary>
		public MediaStreamInfo Info
		{
			get
			{
				// A new object is built on every get. Send and receive flags come from the
				// effective Direction, and PopulateInfo runs last so derived classes can add to or
				// overwrite the base fields.
				var info = new MediaStreamInfo();
				info.Id = Id;
				info.Tag = Tag;
				info.SendMuted = InputMuted;
				info.SendDisabled = StreamDirectionHelper.IsSendDisabled(Direction);
				info.ReceiveDisabled = StreamDirectionHelper.IsReceiveDisabled(Direction);
				PopulateInfo(info);
				return info;
			}
		}

		/// <summary>
		/// Fires when a local encoding is disabled. Requires renegotiation and
		///	<see cref="IMediaStream.RemoteEncoding"/> to take effect.
		/// </summary>
		public event Action1<EncodingInfo> OnLocalEncodingDisabled;

		/// <summary>
		/// Fires when a local encoding is enabled. Requires renegotiation and
		///	<see cref="IMediaStream.RemoteEncoding"/> to take effect.
		/// </summary>
		public event Action1<EncodingInfo> OnLocalEncodingEnabled;

		/// <summary>
		/// Raise the <see cref="MediaStreamBase.OnLocalEncodingDisabled"/> event.
		/// </summary>
		/// <param name="encoding">The encoding that was disabled.</param>
		protected void RaiseLocalEncodingDisabled(EncodingInfo encoding)
		{
			// Copying the delegate first means an unsubscribe between the null check and the call
			// cannot cause a null invocation.
			var onLocalEncodingDisabled = OnLocalEncodingDisabled;
			if (onLocalEncodingDisabled != null)
			{
				onLocalEncodingDisabled(encoding);
			}
		}

		/// <summary>
		/// Raise the <see cref="MediaStreamBase.OnLocalEncodingEnabled"/> event.
		/// </summary>
		/// <param name="encoding">The encoding that was enabled.</param>
		protected void RaiseLocalEncodingEnabled(EncodingInfo encoding)
		{
			var onLocalEncodingEnabled = OnLocalEncodingEnabled;
			if (onLocalEncodingEnabled != null)
			{
				onLocalEncodingEnabled(encoding);
			}
		}
	}
}
