using System;
using System.Collections.Generic;
using VALMEBEX.IO;
using VALMEBEX.IceLink.Ice;
using VALMEBEX.IceLink.Rtcp;
using VALMEBEX.Net;

namespace VALMEBEX.IceLink.Srtp {
	/// <summary>
	/// Base for SRTP media transports: encrypts outgoing frames, decrypts incoming RTP into frames
	/// and RTCP into control frames, and keeps a continuous 64-bit media timestamp across 32-bit
	/// RTP rollovers.
	/// </summary>
	internal abstract class Transport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> : MediaTransport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
		where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection> {

		private VALMEBEX.IceLink.Transport _RtpTransport;
		private VALMEBEX.IceLink.Transport _RtcpTransport;
		private Listener _Listener;
		private ProtectionParameters _LocalParameters;
		private ProtectionParameters _RemoteParameters;
		private VALMEBEX.IceLink.Srtp.Context _Context;

		/// <summary>
		/// An abstract method for creating a frame with an SSRC and payload type.
		/// </summary>
		/// <param name="packet">The RTP packet.</param>
		/// <param name="format">The frame format.</param>
		public abstract TFrame DoCreateFrame(VALMEBEX.IceLink.Rtp.Packet packet, TFormat format);

		/// <summary>
		/// The RTP transport to use when sending packets.
		/// </summary>
		public VALMEBEX.IceLink.Transport RtpTransport {
			get {
				return this._RtpTransport;
			}
		}

		/// <summary>
		/// The RTCP transport to use when sending packets.
		/// </summary>
		public VALMEBEX.IceLink.Transport RtcpTransport {
			get {
				return this._RtcpTransport;
			}
			internal set {
				this._RtcpTransport = value;
			}
		}

		/// <summary>
		/// The listener to receive frames from. This should typically be set to the media-specific
		/// comprehension level in the feature stack. If you do not set the listener, you will not
		/// receive frames.
		/// </summary>
		public Listener Listener {
			get {
				return this._Listener;
			}
			set {
				// Swapping the listener is refused only while started with one already set,
				// because DoStart has subscribed the handlers to the old listener and they would
				// stay attached there.
				if (this._Listener != null && this._State == MediaTransportState.Started) {
					throw new Exception("Cannot set new Listener when one has already been set and the transport has already been started.");
				}
				this._Listener = value;
			}
		}

		/// <summary>
		/// The SRTP protection parameters for outgoing packets.
		/// </summary>
		public ProtectionParameters LocalParameters {
			get {
				return this._LocalParameters;
			}
		}

		/// <summary>
		/// The SRTP protection parameters for incoming packets.
		/// </summary>
		public ProtectionParameters RemoteParameters {
			get {
				return this._RemoteParameters;
			}
		}

		/// <summary>
		/// Queue of outgoing packets.
		/// </summary>
		private List<DataBuffer> _SendQueue = new List<DataBuffer>();

		/// <summary>
		/// Queue of incoming packets.
		/// </summary>
		private List<DataBuffer> _ReceiveQueue = new List<DataBuffer>();

		/// <summary>
		/// The highest timestamp received
		/// </summary>
		private long HighestTimestamp = -1;

		/// <summary>
		/// The RTP timestamp rollover count
		/// </summary>
		private long TimestampRolloverCounter;

		/// <summary>
		/// Creates a new instance of the Srtp.Transport class.
		/// </summary>
		/// <param name="lockObject">The lock object.</param>
		/// <param name="rtpTransport">The RTP transport to use when sending packets.</param>
		/// <param name="rtcpTransport">The RTCP transport to use when sending packets.</param>
		public Transport(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport)
			: base(lockObject) {
			// Null transports are only logged here; DoStart then throws on IsClosed, so
			// construction succeeds but starting fails.
			if (rtpTransport == null) {
				Log.Error("Null RTP transport argument.");
			}
			if (rtcpTransport == null) {
				Log.Error("Null RTCP transport argument.");
			}
			this._RtpTransport = rtpTransport;
			this._RtcpTransport = rtcpTransport;
		}

		/// <summary>
		/// Returns false and leaves any previous parameters and context in place when the two sides
		/// name different profiles; only on a match is a new context built from both keys and
		/// salts.
		/// </summary>
		public bool SetProtectionParameters(ProtectionParameters localParameters, ProtectionParameters remoteParameters) {
			//check that the local and remote protection profiles are the same
			if (localParameters.ProtectionProfileString != remoteParameters.ProtectionProfileString) {
				Log.Error("SRTP protection profiles do not match.");
				return false;
			}
			this._LocalParameters = localParameters;
			this._RemoteParameters = remoteParameters;

			//create the SRTP context
			this._Context = new VALMEBEX.IceLink.Srtp.Context(localParameters.ProtectionProfileString, this._LocalParameters.Key, this._LocalParameters.Salt, this._RemoteParameters.Key, this._RemoteParameters.Salt);

			//done
			return true;
		}

		/// <summary>
		/// Called when the transport is starting.
		/// </summary>
		public override bool DoStart() {
			if (this._Context == null) {
				Log.Error("Parameters must be set prior to calling Start().");
				return false;
			}
			if (this.RtpTransport.IsClosed) {
				Log.Error("Cannot start SRTP transport. Inner RTP transport is closed.");
				return false;
			}
			if (this.RtcpTransport.IsClosed) {
				Log.Error("Cannot start SRTP transport. Inner RTCP transport is closed.");
				return false;
			}
			if (this.Parameters == null) {
				Log.Error("Cannot start SRTP transport. Parameters must be set.");
				return false;
			}
			if (this.Listener == null) {
				Log.Error("Cannot start SRTP transport. A Listener must be set.");
				return false;
			}
			// Removing before adding keeps a repeated Start from subscribing the handlers twice,
			// which would decrypt and deliver every packet twice.
			this._Listener.OnReceiveRtp -= this.ProcessReceiveRtp;
			this._Listener.OnReceiveRtp += this.ProcessReceiveRtp;
			this._Listener.OnReceiveRtcp -= this.ProcessReceiveRtcp;
			this._Listener.OnReceiveRtcp += this.ProcessReceiveRtcp;
			return true;
		}

		/// <summary>
		/// Called when the transport is stopping.
		/// </summary>
		public override bool DoStop() {
			// Assumes a prior successful DoStart; the listener and context are dereferenced
			// without null checks.
			this._Listener.OnReceiveRtp -= this.ProcessReceiveRtp;
			this._Listener.OnReceiveRtcp -= this.ProcessReceiveRtcp;
			this._Context.Destroy();
			this._Context = null;
			this._LocalParameters = null;
			this._RemoteParameters = null;
			return true;
		}

		private void ProcessReceiveRtp(DataBuffer buffer) {
			// The context is copied to a local because DoStop can null the field on another thread
			// between the check and the decrypt.
			VALMEBEX.IceLink.Srtp.Context context = this._Context;
			if (context != null) {
				VALMEBEX.IceLink.Rtp.Packet packet = context.DecryptRtp(buffer);
				if (packet == null) {
					Log.Error("Could not decrypt SRTP packet.");
					return;
				}
				// Packets that decrypt but carry no payload are dropped rather than turned into
				// empty frames.
				if (packet.Payload == null) {
					Log.Debug("Discarding RTP packet of length " + packet.Buffer.Length + " and padding " + packet.PaddingLength + " due to payload length of 0.");
					return;
				}
				this.ReceiveDecryptedRtp(packet);
			}
		}

		private void ProcessReceiveRtcp(DataBuffer buffer) {
			VALMEBEX.IceLink.Srtp.Context context = this._Context;
			if (context != null) {
				VALMEBEX.IceLink.Rtcp.Packet[] packets = context.DecryptRtcp(buffer);
				if (packets == null) {
					Log.Error("Could not decrypt SRTCP packet.");
					return;
				}
				this.ReceiveRtcp(packets);
			}
		}

		/// <summary>
		/// Raises a frame received from the associated listener.
		/// </summary>
		public override void DoReceiveFrame(TFrame frame) {
			this.RaiseReceiveFrame(frame);
		}

		/// <summary>
		/// Receives a decrypted RTP packet.
		/// </summary>
		/// <param name="packet">The RTP packet.</param>
		private void ReceiveDecryptedRtp(VALMEBEX.IceLink.Rtp.Packet packet) {
			if (packet != null) {
				TFormat packetFormat = this.GetFormat(packet.PayloadType);
				if (packetFormat != null) {
					// The format is cloned so marking this frame unencrypted does not change the
					// shared format returned by GetFormat.
					TFormat packetClonedFormat = packetFormat.Clone();
					packetClonedFormat.IsEncrypted = false;
					TFrame frame = this.GenerateFrame(packet, packetClonedFormat);
					if (frame != null) {
						this.ReceiveFrame(frame);
					}
				}
			}
			else {
				Log.Error("Null packet raised to SRTP transport.");
			}
		}

		public TFrame GenerateFrame(VALMEBEX.IceLink.Rtp.Packet packet, TFormat packetFormat) {
			VALMEBEX.IceLink.Srtp.Context context = this._Context;
			if (context == null) {
				return null;
			}
			TFrame frame = this.DoCreateFrame(packet, packetFormat);
			// RtpTimestamp and RtpSequenceNumber keep the raw 32-bit and 16-bit wire values, while
			// Timestamp and SequenceNumber hold the extended values that keep increasing across
			// rollovers.
			frame.RtpTimestamp = packet.Timestamp;
			frame.Timestamp = GetMediaFrameTimestamp(packet.Timestamp);
			frame.RtpSequenceNumber = packet.SequenceNumber;
			frame.SequenceNumber = context.GetRtpDecryptionPacketIndex(packet.SequenceNumber);
			frame.Buffer.SequenceNumber = frame.SequenceNumber;
			frame.SynchronizationSource = packet.SynchronizationSource;
			frame.ContributingSources = packet.ContributingSources;
			return frame;
		}

		/// <summary>
		/// Called when the transport is sending a frame.
		/// </summary>
		/// <param name="frame">The frame.</param>
		public override bool DoSendFrame(TFrame frame) {
			//ensure SRTP context
			if (this._Context == null) {
				Log.Error("Cannot send frame. No context set. Did you SetParameters and Start?");
				return false;
			}

			//get encrypted buffer
			TBuffer encryptedBuffer = frame.GetBuffer(true, true);

			//if no encrypted buffer
			if (encryptedBuffer == null) {

				//use unencrypted (but packetized) buffer
				TBuffer unencryptedBuffer = frame.GetBuffer(true); //packetized
				if (unencryptedBuffer == null) {
					Log.Error("Frame has no packetized buffers to send.");
					return false;
				}

				//encrypt buffer
				encryptedBuffer = this.EncryptBuffer(unencryptedBuffer);
				if (encryptedBuffer == null) {
					return false;
				}

				//add encrypted buffer to frame
				frame.AddBuffer(encryptedBuffer);
			}

			//transport send (if we have active candidate pairs)
			VALMEBEX.IceLink.Ice.Transport iceRtpTransport = this._RtpTransport as VALMEBEX.IceLink.Ice.Transport;
			// Packets are only written while the ICE transport is Connected; in other states, or
			// for a non-ICE transport, the frame is dropped yet true is still returned.
			if (iceRtpTransport != null) {
				if (iceRtpTransport.State == VALMEBEX.IceLink.Ice.TransportState.Connected) {
					foreach (DataBuffer dataBuffer in encryptedBuffer.DataBuffers) {
						iceRtpTransport.Send(dataBuffer);
					}
				}
			}

			return true;
		}

		/// <summary>
		/// Encrypts an unencrypted buffer into a list of packets.
		/// </summary>
		/// <param name="buffer">The buffer.</param>
		private TBuffer EncryptBuffer(TBuffer buffer) {
			VALMEBEX.IceLink.Srtp.Context context = this._Context;
			if (context == null) {
				return null;
			}
			DataBuffer[] unencryptedDataBuffers = buffer.DataBuffers;
			DataBuffer[] encryptedDataBuffers = new DataBuffer[unencryptedDataBuffers.Length];
			for (int a = 0; a < unencryptedDataBuffers.Length; a++) {
				VALMEBEX.IceLink.Rtp.Packet packet = VALMEBEX.IceLink.Rtp.Packet.Wrap(unencryptedDataBuffers[a]);
				if (packet == null) {
					Log.Error("Malformed RTP packet in frame. Transport cannot send.");
					return null;
				}
				DataBuffer encryptedDataBuffer = context.EncryptRtp(packet);
				if (encryptedDataBuffer == null) {
					Log.Error("Encrypt failed. Transport cannot send.");
					return null;
				}
				encryptedDataBuffers[a] = encryptedDataBuffer;
			}
			// The clone takes the encrypted flag and data, so the plain buffer given in stays
			// unchanged.
			TBuffer encryptedBuffer = buffer.Clone();
			encryptedBuffer.Format.IsEncrypted = true;
			encryptedBuffer.DataBuffers = encryptedDataBuffers;
			return encryptedBuffer;
		}

		/// <summary>
		/// Raises control frames received from the associated listener.
		/// </summary>
		public override void DoReceiveControlFrames(MediaControlFrame[] controlFrames) {
			this.RaiseReceiveControlFrames(controlFrames);
		}

		private void ReceiveRtcp(VALMEBEX.IceLink.Rtcp.Packet[] packets) {
			MediaControlFrame[] frames = new MediaControlFrame[packets.Length];
			for (int a = 0; a < packets.Length; a++) {
				VALMEBEX.IceLink.Rtcp.Packet packet = packets[a];
				int payloadType = packets[a].PayloadType;
				// Compound RTCP becomes one control frame per packet in the same order; payload
				// type 200 is a sender report, and unknown types or feedback formats fall back to
				// a generic MediaControlFrame.
				if (payloadType == 200) {
					frames[a] = new SRControlFrame(packet.Buffer);
				}
				else if (payloadType == RRControlFrame.RegisteredPayloadType) {
					frames[a] = new RRControlFrame(packet.Buffer);
				}
				else if (payloadType == SdesControlFrame.RegisteredPayloadType) {
					frames[a] = new SdesControlFrame(packet.Buffer);
				}
				else if (payloadType == ByeControlFrame.RegisteredPayloadType) {
					frames[a] = new ByeControlFrame(packet.Buffer);
				}
				else if (payloadType == AppControlFrame.RegisteredPayloadType) {
					frames[a] = new AppControlFrame(packet.Buffer);
				}
				else if (payloadType == RtpControlFrame.RegisteredPayloadType) {
					// Feedback packets share a payload type, so the low 5 bits of the first byte
					// (the feedback message type) pick the concrete frame.
					if (packet.Byte1Last5Bits == GenericNackControlFrame.RegisteredFeedbackMessageType) {
						frames[a] = new GenericNackControlFrame(packet.Buffer);
					}
					else {
						frames[a] = new MediaControlFrame(packet.Buffer);
					}
				}
				else if (payloadType == PayloadSpecificControlFrame.RegisteredPayloadType) {
					int fmt = packet.Byte1Last5Bits;
					if (fmt == PliControlFrame.RegisteredFeedbackMessageType) {
						frames[a] = new PliControlFrame(packet.Buffer);
					}
					else if (fmt == SliControlFrame.RegisteredFedbackMessageType) {
						frames[a] = new SliControlFrame(packet.Buffer);
					}
					else {
						frames[a] = new MediaControlFrame(packet.Buffer);
					}
				}
				else {
					frames[a] = new MediaControlFrame(packet.Buffer);
				}
			}
			this.ReceiveControlFrames(frames);
		}

		/// <summary>
		/// Sends control data over the associated transport.
		/// </summary>
		/// <param name="controlFrames">The control frames.</param>
		public override void DoSendControlFrames(MediaControlFrame[] controlFrames) {
			// This is a direct cast, unlike the "as" in DoSendFrame, so a non-ICE RTP transport
			// throws here instead of being skipped.
			VALMEBEX.IceLink.Ice.Transport iceRtpTransport = (VALMEBEX.IceLink.Ice.Transport)this._RtpTransport;
			if (iceRtpTransport != null) {
				VALMEBEX.IceLink.Rtcp.Packet[] packets = new VALMEBEX.IceLink.Rtcp.Packet[controlFrames.Length];
				for (int i = 0; i < controlFrames.Length; i++) {
					packets[i] = new VALMEBEX.IceLink.Rtcp.Packet(controlFrames[i].DataBuffer);
				}

				//if IceRtpTransport is closed, it might not have Ufrag/Psswd set. Skipping sending these packets will be better than crashing on iOS
				if(iceRtpTransport.State != VALMEBEX.IceLink.Ice.TransportState.New && iceRtpTransport.State != VALMEBEX.IceLink.Ice.TransportState.Disconnected && iceRtpTransport.State != VALMEBEX.IceLink.Ice.TransportState.Closed)
					iceRtpTransport.Send(this.EncryptRtcp(packets));
			}
		}

		public DataBuffer EncryptRtcp(VALMEBEX.IceLink.Rtcp.Packet[] packets) {
			VALMEBEX.IceLink.Srtp.Context context = this._Context;
			if (context != null) {
				// RTCP encryption is locked on the context because it can run on the control-send
				// path while media packets are processed.
				lock (context) {
					return context.EncryptRtcp(packets);
				}
			}
			return null;
		}

		/// <summary>
		/// Turns a 32-bit RTP timestamp into a monotonic 64-bit one by counting wraps. Example:
		/// highest 4294967000, then 100 arrives; 4294967000 - 2147483648 &gt; 100, so the counter
		/// becomes 1 and the result is 4294967296 + 100 = 4294967396.
		/// </summary>
		public long GetMediaFrameTimestamp(long timestamp) {
			if (this.HighestTimestamp == -1) {
				this.HighestTimestamp = timestamp;
				return timestamp;
			}
			long rolloverCount;
			// The half-range split tells a wrap from reordering: a value more than 2^31 away from
			// the highest is taken to be across the wrap, not a real jump.
			if (this.HighestTimestamp < 2147483648) { //1st half of 32 bit range; rollover check
				// A late packet from before the wrap takes counter - 1 and leaves the highest
				// value and the counter as they are.
				if (timestamp - this.HighestTimestamp > 2147483648) { //timestamp is from before the rollover
					rolloverCount = (this.TimestampRolloverCounter - 1) % 4294967296;
				}
				else {
					rolloverCount = this.TimestampRolloverCounter;
					this.HighestTimestamp = MathAssistant.Max(this.HighestTimestamp, timestamp);
				}
			}
			else {
				if (this.HighestTimestamp - 2147483648 > timestamp) { //timestamp is next timestamp after rollover period
					rolloverCount = (this.TimestampRolloverCounter + 1) % 4294967296;
					this.HighestTimestamp = timestamp;
					this.TimestampRolloverCounter = rolloverCount;
				}
				else {
					rolloverCount = this.TimestampRolloverCounter;
					this.HighestTimestamp = MathAssistant.Max(this.HighestTimestamp, timestamp);
				}
			}
			return (4294967296 * rolloverCount) + timestamp;
		}

	}
}
