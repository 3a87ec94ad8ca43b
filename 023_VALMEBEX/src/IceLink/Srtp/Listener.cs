using System;
using VALMEBEX.IceLink.Rtcp;

namespace VALMEBEX.IceLink.Srtp
{
    /// <summary>
    /// Listens to a shared transport and processes RTP packets.
    /// </summary>
    internal class Listener
    {
        /// <summary>
        /// Gets the ID of the listener.
        /// </summary>
        public string Id
        {
            get { return _Id; }
        }

        /// <summary>
        /// Indicates that any RTP/RTCP packets received by this listener
        /// should be accepted, regardless of whether or not the serial matches
        /// our local or remote serials.
        /// </summary>
        /// <remarks>
        /// The main scenario in which you'd want to use this feature is in the case
        /// of alternate media via the RemoteManager.  In this scenario, the local
        /// StreamingContext will be streaming using a different serial then the
        /// RemoteStreamingContext, which would (by default) cause packets to be
        /// discarded. Using this flag, the RemoteStreamingContext listener would accept
        /// all packets, regardless of associated serial.
        /// </remarks>
        internal bool BypassSsrcCheck { get; set; }

        private string _Id;
        private VALMEBEX.IceLink.Transport _RtpTransport;
        private VALMEBEX.IceLink.Transport _RtcpTransport;
        private MediaTransportState _State;
        private object _Lock;

        /// <summary>
        /// Occurs when a RTP packet is received.
        /// </summary>
        public event Action1<DataBuffer> OnReceiveRtp;

        /// <summary>
        /// Occurs when a RTCP packet is received.
        /// </summary>
        public event Action1<DataBuffer> OnReceiveRtcp;

        /// <summary>
        /// Occurs when the state changes.
        /// </summary>
        public event Action1<Listener> OnStateChange;

        /// <summary>
        /// Gets the media transports this instance is responsible for.
        /// </summary>
        public IMediaTransport[] MediaTransports { get; set; }

        /// <summary>
        /// Gets the RTP transport associated with this instance.
        /// </summary>
        public VALMEBEX.IceLink.Transport RtpTransport { get { return _RtpTransport; } }

        /// <summary>
        /// Gets the RTCP transport associated with this instance.
        /// </summary>
        public VALMEBEX.IceLink.Transport RtcpTransport { get { return _RtcpTransport; } }

        /// <summary>
        /// Gets the current state.
        /// </summary>
        public MediaTransportState State { get { return _State; } }

        /// <summary>
        /// Initializes a new instance of a Listener with the specified transports.
        /// </summary>
        /// <param name="lockObject">The lock object.</param>
        /// <param name="rtpTransport">The RTP transport.</param>
        /// <param name="rtcpTransport">The RTCP transport.</param>
        /// <param name="videoTransport">The video transport.</param>
        public Listener(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, VideoTransport videoTransport)
            : this(lockObject, rtpTransport, rtcpTransport, new VideoTransport[] { videoTransport }, new AudioTransport[0])
        {
        }

        /// <summary>
        /// Initializes a new instance of a Listener with the specified transports.
        /// </summary>
        /// <param name="lockObject">The lock object.</param>
        /// <param name="rtpTransport">The RTP transport.</param>
        /// <param name="rtcpTransport">The RTCP transport.</param>
        /// <param name="audioTransport">The audio transport.</param>
        public Listener(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, AudioTransport audioTransport)
            : this(lockObject, rtpTransport, rtcpTransport, new VideoTransport[0], new AudioTransport[] { audioTransport })
        {
        }

        /// <summary>
        /// Initializes a new instance of a Listener with the specified transports.
        /// </summary>
        /// <param name="lockObject">The lock object.</param>
        /// <param name="rtpTransport">The RTP transport.</param>
        /// <param name="rtcpTransport">The RTCP transport.</param>
        /// <param name="videoTransport">The video transport.</param>
        /// <param name="audioTransport">The audio transport.</param>
        public Listener(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, VideoTransport videoTransport, AudioTransport audioTransport)
            : this(lockObject, rtpTransport, rtcpTransport, new VideoTransport[] { videoTransport }, new AudioTransport[] { audioTransport })
        {
        }

        /// <summary>
        /// Initializes a new instance of a Listener with the specified transports.
        /// </summary>
        /// <param name="lockObject">The lock object.</param>
        /// <param name="rtpTransport">The RTP transport.</param>
        /// <param name="rtcpTransport">The RTCP transport.</param>
        /// <param name="videoTransports">The video transports.</param>
        /// <param name="audioTransports">The audio transports.</param>
        public Listener(object lockObject, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, VideoTransport[] videoTransports, AudioTransport[] audioTransports)
        {
            // A GUID without dashes gives each listener a unique 32-character hex Id.
            _Id = Guid.NewGuid().ToString().Replace("-", "");
            _State = MediaTransportState.New;
            _Lock = lockObject;

            // Video transports come first, then audio. Only video transports get a back-reference
            // to this listener.
            this.MediaTransports = new IMediaTransport[videoTransports.Length + audioTransports.Length];
            int count = 0;
            foreach (var videoTransport in videoTransports)
            {
                videoTransport.Listener = this;
                this.MediaTransports[count++] = videoTransport;
            }
            foreach (var audioTransport in audioTransports)
            {
                this.MediaTransports[count++] = audioTransport;
            }

            _RtpTransport = rtpTransport;
            _RtcpTransport = rtcpTransport;
        }

        /// <summary>
        /// Starts the listener.
        /// </summary>
        /// <returns>False if the listener was already started or has been stopped, true otherwise.</returns>
        public bool Start()
        {
            // The state check, event attach and state change happen under the shared lock, so
            // concurrent Start and Stop calls cannot double-attach handlers.
            lock (_Lock)
            {
                // A stopped listener has null transports and cannot be restarted, so Started and
                // Stopped both short-circuit here.
                if (_State == MediaTransportState.Started || _State == MediaTransportState.Stopped) return false;
                AttachTransportEvents();
                _State = MediaTransportState.Started;
                Action1<Listener> onStateChange = this.OnStateChange;
                if (onStateChange != null) onStateChange(this);
            }
            return true;
        }

        /// <summary>
        /// Stops the stream.
        /// </summary>
        public bool Stop()
        {
            lock (_Lock)
            {
                if (_State == MediaTransportState.Stopped) return false;
                DetachTransportEvents();
                _State = MediaTransportState.Stopped;
                Action1<Listener> onStateChange = this.OnStateChange;
                if (onStateChange != null) onStateChange(this);
            }
            // Transports are released outside the lock, after handlers are detached, so no further
            // callbacks can arrive.
            if (Log.IsDebugEnabled) Log.Debug(string.Format("Listener {0} shut down.", Id));
            _RtcpTransport = null;
            _RtpTransport = null;
            return true;
        }

        private void AttachTransportEvents()
        {
            _RtpTransport.OnReceive += ProcessReceive;
            // RTCP may be multiplexed on the RTP transport, in which case no separate RTCP
            // transport is given.
            if (_RtcpTransport != null) _RtcpTransport.OnReceive += ProcessReceive;
        }

        private void DetachTransportEvents()
        {
            _RtpTransport.OnReceive -= ProcessReceive;
            if (_RtcpTransport != null) _RtcpTransport.OnReceive -= ProcessReceive;
        }

        private void ProcessReceive(DataBuffer buffer)
        {
            // Each packet is tried as RTP first. Anything RtpPacket.Wrap rejects is treated as
            // RTCP.
            if (!ProcessRtp(buffer) && !ProcessRtcp(buffer))
            {
                throw new Exception("Could not validate packet.");
            }
        }

        private bool ProcessRtp(DataBuffer buffer)
        {
            var rtpPacket = RtpPacket.Wrap(buffer);
            if (rtpPacket != null)
            {
                RaiseReceive(buffer, rtpPacket.SynchronizationSource, rtpPacket.PayloadType);
                return true;
            }
            return false;
        }

        private bool ProcessRtcp(DataBuffer buffer)
        {
            var rtcpPacket = new Packet(buffer);
            if (rtcpPacket != null)
            {
                // The sender SSRC sits at byte offset 4 in the RTCP header, so packets shorter
                // than 8 bytes have none to read.
                if (rtcpPacket.Buffer.Length >= 8)
                {
                    long synchronizationSource = rtcpPacket.Buffer.Read32(4);
                    RaiseReceive(rtcpPacket.Buffer, synchronizationSource);
                    return true;
                }
                if (Log.IsWarnEnabled) Log.Warn("Discarding RTCP packet as it contains no SSRC or Payload.");
            }
            return false;
        }

        private void RaiseReceive(DataBuffer buffer, long synchronizationSource)
        {
            RaiseReceive(buffer, synchronizationSource, -1);
        }

        private void RaiseReceive(DataBuffer buffer, long synchronizationSource, int rtpPayloadType)
        {
            var allSsrcUnknown = true;
            var allPayloadTypeUnknown = true;
            foreach (var mediaTransport in this.MediaTransports)
            {
                // A payload type of -1 marks RTCP, which matches every media transport.
                if (rtpPayloadType == -1 || mediaTransport.HasPayloadType(rtpPayloadType))
                {
                    allSsrcUnknown = false;
                    // RTCP also reaches any transport whose remote SSRCs are not known yet.
                    // BypassSsrcCheck accepts every SSRC.
                    if ((rtpPayloadType == -1 && mediaTransport.RemoteSynchronizationSources.Length == 0) || mediaTransport.HasRemoteSynchronizationSource(synchronizationSource) || this.BypassSsrcCheck)
                    {
                        allPayloadTypeUnknown = false;
                        // The event fires once for each matching transport, so a packet that
                        // matches several transports is raised several times.
                        var onReceive = rtpPayloadType >= 0 ? this.OnReceiveRtp : this.OnReceiveRtcp;
                        if (onReceive != null) onReceive(buffer);
                    }
                }
            }
            // In practice, allSsrcUnknown tracks whether any transport matched the payload type,
            // and allPayloadTypeUnknown tracks whether any matched the SSRC. The names are swapped
            // relative to their use.
            if (allSsrcUnknown)
            {
                if (Log.IsWarnEnabled) Log.Warn(string.Format("Discarding RTP packet with unrecognized payload type '{0}'.", rtpPayloadType.ToString()));
            }
            else if (allPayloadTypeUnknown)
            {
                if(rtpPayloadType >= 0)
                {
                    if (Log.IsDebugEnabled) Log.Debug(string.Format("Discarding {0} packet with unrecognized synchronization source of {1} for payload type {2}.", rtpPayloadType == -1 ? "RTCP" : "RTP", synchronizationSource.ToString(), rtpPayloadType.ToString()));
                }
                else
                {
                    if (Log.IsWarnEnabled) Log.Warn(string.Format("Discarding {0} packet with unrecognized synchronization source '{1}'.", rtpPayloadType == -1 ? "RTCP" : "RTP", synchronizationSource.ToString()));
                }
            }
        }
    }
}
