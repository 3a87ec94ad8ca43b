/*
 * Runs one RTP media stream over separate RTP and RTCP ICE transports, keeping a default sender
 * plus senders and receivers keyed by synchronization source. DoStart builds the streams from the
 * negotiated parameters and subscribes to the Listener, whose inbound RTP goes to a receiver and
 * whose inbound RTCP is filtered per stream before reaching ReceiveControlFrames. Outbound frames
 * go to a sender picked by SSRC, and outbound control frames are filtered, then joined with
 * generated SR or RR and SDES frames, with bare reports limited to one per second. Two scheduled
 * items alternate a 3 s pause and a 10 s collection window feeding a bandwidth estimator that
 * drives periodic REMB frames for video.
 */
using System;
using System.Collections.Generic;
using System.Security.Cryptography;

using VALMEBEX.IceLink;
using VALMEBEX.IceLink.Srtp;

namespace VALMEBEX.IceLink.Rtp
{
    /// <summary>
    /// Generic RTP stream transport; subclasses supply only frame construction, while all SSRC
    /// routing, RTCP filtering, report generation and bandwidth estimation live here and are shared
    /// by every media type.
    /// </summary>
    internal abstract class Transport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> : MediaTransport<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
        where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
    {
        #region Fields

        private static ILog _log = Log.GetLogger(typeof(Transport<,,,,>));

        /// <summary>
        /// Built once in the constructor from the stream type and Id, for example "video-" followed
        /// by the Id, and passed to every log call so lines from different transports can be told
        /// apart.
        /// </summary>
        private string _LogScope;

        private StreamDirection _Direction = StreamDirection.Inactive;
        private VALMEBEX.IceLink.Transport _RtpTransport;
        private VALMEBEX.IceLink.Transport _RtcpTransport;
        private Listener _Listener;

        /// <summary>
        /// Sender for DefaultLocalSynchronizationSource, created directly in DoStart and reached
        /// through GetSender's default branch rather than by a search of _Senders; it is the
        /// fallback for RR and feedback frames when no other sender exists.
        /// </summary>
        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> _DefaultSender;
        /// <summary>
        /// -1 means no report has been sent yet, which makes CanSendReport allow the first one at
        /// once.
        /// </summary>
        private long _LastReportSentSystemTimestamp = -1L;

        /// <summary>
        /// Replaced wholesale under _SendersLock on every add or remove, never edited in place, so
        /// lock-free readers that grab the reference iterate a stable array.
        /// </summary>
        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] _Senders = new Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] { };
        private Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] _Receivers = new Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] { };
        /// <summary>
        /// Guards writes to _Senders and the pushing of new ICE transports into senders;
        /// _ReceiversLock plays the same role for _Receivers, and the two are never taken together
        /// here.
        /// </summary>
        private object _SendersLock = new object();
        private object _ReceiversLock = new object();
        /// <summary>
        /// Generated once per transport instance, so the default sender keeps the same SSRC across
        /// stop and start.
        /// </summary>
        private long _DefaultSynchronizationSource = Utility.GenerateSynchronizationSource();

        /// <summary>
        /// Clock sources used to stamp inbound RTP, inbound RTCP and outbound RTCP; the Test
        /// properties can replace them, which lets rate limits and reports be driven by a fake
        /// clock.
        /// </summary>
        private Function0<long> _GetInboundRtpTransportSystemTimestamp = ManagedStopwatch.GetTimestamp;
        private Function0<long> _GetInboundRtcpTransportSystemTimestamp = ManagedStopwatch.GetTimestamp;
        private Function0<long> _GetOutboundRtcpTransportSystemTimestamp = ManagedStopwatch.GetTimestamp;

        /// <summary>
        /// Created in the constructor with a receive cap in bits per second; it takes octet counts,
        /// loss percentages and remote REMB bitrates, and its downstream estimate feeds SendRemb.
        /// </summary>
        private BandwidthEstimator _BandwidthEstimator;

        /// <summary>
        /// Three scheduled callbacks built in the constructor; the first two suspend and resume
        /// each other to cycle between pause and collection, and the REMB one exists only for video
        /// streams.
        /// </summary>
        internal ScheduledItem StartCollectingBWStatsSI;
        internal ScheduledItem ProcessBandwidthStatsSI;
        internal ScheduledItem DispatchRembSI;
        /// <summary>
        /// Starts true so loss reports and REMB frames seen while send and receive parameters are
        /// still settling do not reach the estimator; only StartCollectingBWStats clears it.
        /// </summary>
        private bool _IgnoreStats = true;
        /// <summary>
        /// Both values are in milliseconds: a 3 s wait before each collection window and a 10 s
        /// window length.
        /// </summary>
        private int _DelayToStartCollectingBWData = 3 * 1000; //3 sec
        private int _DurationOfBWDataCollection = 10 * 1000; //10 sec
 
        #endregion

        #region Abstract

        /// <summary>
        /// Factory passed to each receiver's constructor so it can allocate arrays of the concrete
        /// frame type.
        /// </summary>
        public abstract TFrame[] CreateFrameArray(int size);
        /// <summary>
        /// Installed as each receiver's CreateFrame delegate, turning a depacketized RTP header and
        /// payload into a concrete frame.
        /// </summary>
        public abstract TFrame CreateFrame(RtpPacketHeader header, DataBuffer payload, TFormat format);

        #endregion

        #region Properties

        public StreamDirection Direction
        {
            get
            {
                return _Direction;
            }
            set
            {                
                _Direction = value;
            }
        }

        public StreamType Type
        {
            get;
            private set;
        }

        public JitterConfig JitterConfig
        {
            get;
            private set;
        }

        public NackConfig NackConfig
        {
            get;
            private set;
        }

        public RedFecConfig RedFecConfig
        {
            get;
            private set;
        }

        public bool LegacyReceiver
        {
            get;
            set;
        }

        public bool DisableAutomaticReports
        {
            get;
            set;
        }

        public VALMEBEX.IceLink.Transport RtpTransport
        {
            get
            {
                return _RtpTransport;
            }
            // Held under _SendersLock so a sender added at the same moment cannot miss the new
            // transport; every existing sender and the default sender are switched over at once.
            internal set
            {
                lock (_SendersLock)
                {
                    _RtpTransport = value;
                    UpdateSendingPrimaryIceTransport(_RtpTransport);
                }
            }
        }

        public VALMEBEX.IceLink.Transport RtcpTransport
        {
            get
            {
                return _RtcpTransport;
            }
            // Same pattern as RtpTransport, switching every sender's RTCP path.
            internal set
            {
                lock (_SendersLock)
                {
                    _RtcpTransport = value;
                    UpdateSendingSecondaryIceTransport(_RtcpTransport);
                }
            }
        }

        public Listener Listener
        {
            get
            {
                return _Listener;
            }
            set
            {
                // Replacing a listener is refused only when one is already set and the transport
                // is running, because DoStart subscribed to the old one; setting it before start,
                // or setting the first one, is always allowed.
                if (_Listener != null && _State == MediaTransportState.Started)
                {
                    throw new Exception("Cannot set new Listener when one has already been set and the transport has already been started.");
                }

                _Listener = value;
            }
        }

        public ProtectionParameters LocalProtectionParameters
        {
            get;
            private set;
        }

        public ProtectionParameters RemoteProtectionParameters
        {
            get;
            private set;
        }

        /// <summary>
        /// Raised from DoSendControlFrames with the final frame list, after filtering and after
        /// report and SDES frames are added, just before the sender sends them.
        /// </summary>
        public event Action1<MediaControlFrame[]> OnSendControlFrames;

        #region Stats

        /// <summary>
        /// Returns a fresh copy of the current array, so callers can iterate it while streams are
        /// being added or removed; the default sender created by DoStart is not in it.
        /// </summary>
        public Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] Senders
        {
            get
            {
                List<Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>> senders = new List<Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>();

                foreach (var sender in _Senders)
                {
                    senders.Add(sender);
                }

                return senders.ToArray();
            }
        }

        public Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>[] Receivers
        {
            get
            {
                List<Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>> receivers = new List<Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>();

                foreach (var receiver in _Receivers)
                {
                    receivers.Add(receiver);
                }

                return receivers.ToArray();
            }
        }

        /// <summary>
        /// The First and Single helpers below give the lookups that fill in missing SSRCs; callers
        /// treat a 0 result from the SSRC properties as "no stream".
        /// </summary>
        public Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> FirstSender
        {
            get
            {
                return Utility.FirstOrDefault(Senders);
            }
        }

        public Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> FirstReceiver
        {
            get
            {
                return Utility.FirstOrDefault(Receivers);
            }
        }

        public Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> SingleSender
        {
            get
            {
                return Utility.SingleOrDefault(Senders);
            }
        }

        public Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> SingleReceiver
        {
            get
            {
                return Utility.SingleOrDefault(Receivers);
            }
        }

        public long DefaultLocalSynchronizationSource
        {
            get
            {
                return _DefaultSynchronizationSource;
            }
        }

        public long FirstLocalSynchronizationSource
        {
            get
            {
                var sender = FirstSender;
                if (sender != null)
                {
                    return sender.LocalSynchronizationSource;
                }
                // 0 is the "no stream" value used across this class; ProcessOutboundRtcp and
                // GetReportControlFrames test for it to fall back to the default SSRC.
                return 0;
            }
        }

        public long FirstRemoteSynchronizationSource
        {
            get
            {
                var receiver = FirstReceiver;
                if (receiver != null)
                {
                    return receiver.RemoteSynchronizationSource;
                }
                return 0;
            }
        }

        public long SingleLocalSynchronizationSource
        {
            get
            {
                var sender = SingleSender;
                if (sender != null)
                {
                    return sender.LocalSynchronizationSource;
                }
                return 0;
            }
        }

        public long SingleRemoteSynchronizationSource
        {
            get
            {
                var receiver = SingleReceiver;
                if (receiver != null)
                {
                    return receiver.RemoteSynchronizationSource;
                }
                return 0;
            }
        }

        /// <summary>
        /// Sums over the Senders snapshot, so it counts only streams in _Senders;
        /// ProcessBandwidthStats and StartCollectingBWStats pass it to the estimator to measure
        /// bytes over each window.
        /// </summary>
        public long OctetsSentRtp
        {
            get
            {
                long octetsSentRtp = 0;

                foreach (var sender in Senders)
                {
                    octetsSentRtp += sender.OctetsSentRtp;
                }

                return octetsSentRtp;
            }
        }

        public long OctetsReceivedRtp
        {
            get
            {
                long octetsReceivedRtp = 0;

                foreach (var receiver in Receivers)
                {
                    octetsReceivedRtp += receiver.OctetsReceivedRtp;
                }

                return octetsReceivedRtp;
            }
        }
        
        #endregion

        #region Test

        public Function0<long> GetInboundRtpTransportSystemTimestamp
        {
            get
            {
                return _GetInboundRtpTransportSystemTimestamp;
            }
            set
            {
                // A null value is ignored, so these clock functions can be called without a null
                // check anywhere in the class.
                if (value != null)
                {
                    _GetInboundRtpTransportSystemTimestamp = value;
                }
            }
        }

        public Function0<long> GetInboundRtcpTransportSystemTimestamp
        {
            get
            {
                return _GetInboundRtcpTransportSystemTimestamp;
            }
            set
            {
                if (value != null)
                {
                    _GetInboundRtcpTransportSystemTimestamp = value;
                }
            }
        }

        public Function0<long> GetOutboundRtcpTransportSystemTimestamp
        {
            get
            {
                return _GetOutboundRtcpTransportSystemTimestamp;
            }
            set
            {
                if (value != null)
                {
                    _GetOutboundRtcpTransportSystemTimestamp = value;
                }
            }
        }

        /// <summary>
        /// Optional hooks copied into each sender or receiver when it is created; changing them
        /// later does not reach streams that already exist.
        /// </summary>
        public Function1<VALMEBEX.IceLink.DataBuffer, VALMEBEX.IceLink.DataBuffer> TestReceivedRtpBuffer { get; set; }

        public Function1<VALMEBEX.IceLink.DataBuffer, VALMEBEX.IceLink.DataBuffer> TestSendingRtpBuffer { get; set; }

        /// <summary>
        /// Passes through the estimator's value; it needs the estimator the constructor always
        /// creates.
        /// </summary>
        internal long EstimatedUpstreamBitrate 
        { 
            get
            {
                return _BandwidthEstimator.EstimatedUpstreamBitrate;
            }
        }

        #endregion

        #region Bandwidth Control

        /// <summary>
        /// Called for inbound REMB frames; the remote peer's bitrate estimate reaches the estimator
        /// only during a collection window, under the base class lock shared with the scheduled
        /// callbacks.
        /// </summary>
        private void ProcessRembControlFrame(RembControlFrame frame)
        {
            lock (this._Lock)
            {
                //ignore stats computed during the process of setting the send and receive parameters
                if (!_IgnoreStats)
                {
                    _BandwidthEstimator.ProcessUplinkBandwidthFromRemoteRemb(frame.Bitrate);
                }
            }
        }

        /// <summary>
        /// Ends a 10 s collection window: it closes the window to new loss and REMB input, hands
        /// the octet totals to the estimator for the whole window, and re-arms the 3 s start item,
        /// so the two items take turns.
        /// </summary>
        private void ProcessBandwidthStats(ScheduledItem item)
        {
            lock (_Lock)
            {
                // Suspended first so this callback cannot run again on its next interval before
                // the start item reopens a window.
                ProcessBandwidthStatsSI.Suspended = true;//just in case -> that is, prevent it from being invoke more than once  
                _IgnoreStats = true;
                _BandwidthEstimator.ProcessBandwidthStats(this.OctetsSentRtp, this.OctetsReceivedRtp);
                StartCollectingBWStatsSI.Suspended = false;
            }
        }

        /// <summary>
        /// Opens a collection window: it records the starting octet totals, arms the 10 s process
        /// item, and lets stats flow by clearing _IgnoreStats; it suspends itself so it runs once
        /// per cycle.
        /// </summary>
        internal void StartCollectingBWStats(ScheduledItem item)
        {
            lock (_Lock)
            {
                StartCollectingBWStatsSI.Suspended = true; //ensures the method is called once 
                _BandwidthEstimator.StartCollectingBWStats(this.OctetsSentRtp, this.OctetsReceivedRtp);
                ProcessBandwidthStatsSI.Suspended = false;
                _IgnoreStats = false;
            }
        }

        /// <summary>
        /// Scheduled every 1000 ms for video only; it builds a REMB frame naming the remote SSRCs
        /// the bitrate limit applies to and sends it only when a positive bitrate exists.
        /// </summary>
        private void SendRemb(ScheduledItem item)
        {
            var receivers = this.Receivers;
            var ssrcs = new List<long>();

            foreach (var receiver in receivers)
            {
                long ssrc = receiver.RemoteSynchronizationSource;
                if (ssrc != -1)
                {
                    ssrcs.Add(ssrc);
                }
            }
            // If any receiver has not learned its remote SSRC yet (-1), the list is emptied rather
            // than sent partly filled, so the REMB carries no SSRC entries.
            if (ssrcs.Count != receivers.Length)
            {
                ssrcs.Clear();
            }

            // MaxInputBitrate is scaled by 1000 to match the estimator's bits per second; when
            // both values exist the smaller wins. Example: MaxInputBitrate 1500 and estimate
            // 1,200,000 give min(1,200,000, 1,500,000) = 1,200,000; if both are -1 the result is
            // -1 and nothing is sent.
            long maximumTargetBitrate = -1;
            if (this.MaxInputBitrate > -1 && this._BandwidthEstimator.EstimatedDownstreamBitrate > -1)
            {
                maximumTargetBitrate = MathAssistant.Min(this._BandwidthEstimator.EstimatedDownstreamBitrate, (long)(this.MaxInputBitrate * 1000));
            }
            else if (this.MaxInputBitrate > -1)
            {
                maximumTargetBitrate = this.MaxInputBitrate * 1000;
            }
            else
            {
                maximumTargetBitrate = this._BandwidthEstimator.EstimatedDownstreamBitrate;
            }

            // Zero or negative means no usable limit yet, so no REMB goes out this interval.
            if (maximumTargetBitrate > 0)
            {
                RembControlFrame frame = new RembControlFrame(maximumTargetBitrate, Utility.ToLongArray(ssrcs));

                if (_log.IsVerboseEnabled)
                {
                    _log.Verbose(_LogScope, string.Format("Dispatching {0}", frame.ToString()));
                }

                SendControlFrames(new MediaControlFrame[] { frame });
            }
        }

        #endregion

        #region Round Trip Time

        private int _TestRoundTripTime = -1;

        public int TestRoundTripTime
        {
            get
            {
                return _TestRoundTripTime;
            }
            set
            {
                _TestRoundTripTime = value;
            }
        }

        /// <summary>
        /// Picks the first non-negative value from three sources in turn: the test override, the
        /// first sender with a measured RTT, and the RTP ICE transport; -1 means unknown, and
        /// KeyFrameIntervalTicks and receivers rely on that.
        /// </summary>
        public int RoundTripTime
        {
            get
            {
                var rtt = TestRoundTripTime;
                if (rtt >= 0)
                {
                    return rtt;
                }

                // Reads the _Senders reference once through foreach; the default sender is not
                // asked.
                foreach (var sender in _Senders)
                {
                    var track = sender.RoundTripTime;
                    if (track >= 0)
                    {
                        return track;
                    }
                }

                var transport = RtpTransport;
                if (transport != null)
                {
                    return transport.RoundTripTime;
                }

                return -1;
            }
        }
        
        #endregion
        #endregion

        #region Constructors

        /// <summary>
        /// The bitrate cap arrives in kbps and is scaled by 1000 for the estimator; setting the
        /// transport properties here runs their setters, which at this point have no senders to
        /// update yet.
        /// </summary>
        public Transport(object lockObject, StreamType streamType, NackConfig nackConfig, RedFecConfig redFecConfig, JitterConfig jitterConfig, bool disableAutomaticReports, VALMEBEX.IceLink.Transport rtpTransport, VALMEBEX.IceLink.Transport rtcpTransport, long maxReceiveBitrate)
            : base(lockObject)
        {
            if (maxReceiveBitrate > 0)
            {
                _BandwidthEstimator = new BandwidthEstimator(maxReceiveBitrate * 1000);
            }
            else
            {
                // With no positive cap, 2000 kbps becomes 2,000,000 bits per second.
                _BandwidthEstimator = new BandwidthEstimator(2000 * 1000); //assume 2000 kbps
            }

            this.Type = streamType;
            this.NackConfig = nackConfig;
            this.RedFecConfig = redFecConfig;
            this.JitterConfig = jitterConfig;
            this.DisableAutomaticReports = disableAutomaticReports;
            this.RtpTransport = rtpTransport;
            this.RtcpTransport = rtcpTransport;

            _LogScope = string.Format("{0}-{1}", Type.ToString().ToLower(), Id.ToString());

            // Only video gets REMB, first fired with no delay and then every 1000 ms.
            if (streamType == StreamType.Video)
            {
                DispatchRembSI = new ScheduledItem(SendRemb, /* delay */ 0, /* interval */ 1000, ScheduledItem.Unset, ScheduledItem.Unset);
            }
            // The start item fires after 3000 ms, while the process item starts suspended, so the
            // first collection window opens 3 s after the schedule begins and closes 10 s later.
            StartCollectingBWStatsSI = new ScheduledItem(StartCollectingBWStats,  _DelayToStartCollectingBWData, _DelayToStartCollectingBWData, ScheduledItem.Unset, ScheduledItem.Unset);
            ProcessBandwidthStatsSI = new ScheduledItem(ProcessBandwidthStats, _DurationOfBWDataCollection, _DurationOfBWDataCollection, ScheduledItem.Unset, ScheduledItem.Unset){ Suspended = true};
        }
        #endregion

        #region Stream methods

        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetSender(long localSynchronizationSource)
        {
            return GetSender(localSynchronizationSource, null, null, false);
        }

        /// <summary>
        /// Looks up a sender by local SSRC without locking; the default SSRC goes straight to
        /// _DefaultSender, which can still be null before DoStart. With create set, a miss leads to
        /// GetOrAddSenderWithLock, which searches again under the lock so two racing callers cannot
        /// add the same SSRC twice.
        /// </summary>
        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetSender(long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId, bool create)
        {
            // handle the default sender
            if (localSynchronizationSource == DefaultLocalSynchronizationSource)
            {
                return _DefaultSender;
            }

            // handle all other senders
            foreach (var stream in _Senders)
            {
                if (stream.LocalSynchronizationSource == localSynchronizationSource)
                {
                    return stream;
                }
            }

            // otherwise create it
            if (!create)
            {
                return null;
            }
            return GetOrAddSenderWithLock(localSynchronizationSource, localRtpStreamId, localRepairedRtpStreamId);
        }

        private Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetReceiver(long remoteSynchronizationSource)
        {
            return GetReceiver(remoteSynchronizationSource, false);
        }

        /// <summary>
        /// Same lock-free lookup then locked add as GetSender, but with no default stream; a
        /// created receiver gets no stream ids.
        /// </summary>
        private Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetReceiver(long remoteSynchronizationSource, bool create)
        {
            foreach (var stream in _Receivers)
            {
                if (stream.RemoteSynchronizationSource == remoteSynchronizationSource)
                {
                    return stream;
                }
            }

            if (!create)
            {
                return null;
            }

            return GetOrAddReceiverWithLock(remoteSynchronizationSource, null, null);
        }

        #endregion

        #region Transport methods


        /// <summary>
        /// Sets the protection information used to encrypt outbound frames and decrypt inbound frames. The protection profiles must match between the local and remote media transports.
        /// </summary>
        /// <param name="localProtectionParameters">The local protection parameters.</param>
        /// <param name="remoteProtectionParameters">The remote protection parameters.</param>
        /// <returns>Whether or not the parameters were accepted. If <code>false</code>, check your logs.</returns>
        public bool SetProtectionParameters(ProtectionParameters localProtectionParameters, ProtectionParameters remoteProtectionParameters)
        {
            // Only the profile names are compared; keys are not checked here, and DoStart refuses
            // to run until both parameter sets are stored.
            if (localProtectionParameters.ProtectionProfileString != remoteProtectionParameters.ProtectionProfileString)
            {
                _log.Error(_LogScope, "Cannot set protection parameters. Protection profiles do not match.");
                return false;
            }

            LocalProtectionParameters = localProtectionParameters;
            RemoteProtectionParameters = remoteProtectionParameters;

            return true;
        }

        #endregion

        #region Init / Destroy

        /// <summary>
        /// Each check logs and returns false without side effects, so a failed start can be retried
        /// once the missing piece is supplied. The protection check must come first because
        /// CreateSender and CreateReceiver copy these parameters into every stream.
        /// </summary>
        public override bool DoStart()
        {
            if (Parameters == null)
            {
                _log.Error(_LogScope, "Cannot start. Parameters are not set.");
                return false;
            }

            if (LocalProtectionParameters == null || RemoteProtectionParameters == null)
            {
                _log.Error(_LogScope, "Cannot start. Protection parameters are not set.");
                return false;
            }

            // RtpTransport and RtcpTransport are used without a null check, so both must have been
            // supplied by construction or set later.
            if (RtpTransport.IsClosed)
            {
                _log.Error(_LogScope, "Cannot start. Inner RTP transport is closed.");
                return false;
            }

            if (RtcpTransport.IsClosed)
            {
                _log.Error(_LogScope, "Cannot start. Inner RTCP transport is closed.");
                return false;
            }

            if (_Listener == null)
            {
                _log.Error(_LogScope, "Cannot start. Listener is not set.");
                return false;
            }

            // create senders and receivers
            _DefaultSender = CreateSender(DefaultLocalSynchronizationSource, null, null);

            // The stream id arrays are read at the same index as the SSRC array, so each must be
            // at least as long as it; duplicate SSRCs collapse to one sender because
            // GetOrAddSenderWithLock returns the existing one.
            var localSynchronizationSources = Parameters.LocalSynchronizationSources;
            var localRtpStreamIds = Parameters.LocalRtpStreamIds;
            var localRepairedRtpStreamIds = Parameters.LocalRepairedRtpStreamIds;
            for (int ii = 0; ii < localSynchronizationSources.Length; ii++)
            {
                GetOrAddSenderWithLock(localSynchronizationSources[ii], localRtpStreamIds[ii], localRepairedRtpStreamIds[ii]);
            }

            var remoteSynchronizationSources = Parameters.RemoteSynchronizationSources;
            var remoteRtpStreamIds = Parameters.RemoteRtpStreamIds;
            var remoteRepairedRtpStreamIds = Parameters.RemoteRepairedRtpStreamIds;
            // Receivers are created ahead of any packet so their SSRCs appear in REMB frames and
            // report blocks from the start; packets from other SSRCs still create receivers on
            // demand.
            for (int ii = 0; ii < remoteSynchronizationSources.Length; ii++)
            {
                GetOrAddReceiverWithLock(remoteSynchronizationSources[ii], remoteRtpStreamIds[ii], remoteRepairedRtpStreamIds[ii]);
            }

            // wire up receiver
            _Listener.OnReceiveRtp -= Listener_OnReceiveRtp;
            // Each handler is removed before it is added, so calling DoStart again does not
            // subscribe twice and deliver each packet twice.
            _Listener.OnReceiveRtp += Listener_OnReceiveRtp;
            _Listener.OnReceiveRtcp -= Listener_OnReceiveRtcp;
            _Listener.OnReceiveRtcp += Listener_OnReceiveRtcp;

            return true;
        }

        /// <summary>
        /// Unsubscribes first so no new inbound packet reaches a receiver being destroyed, then
        /// tears down receivers, senders and finally the default sender.
        /// </summary>
        public override bool DoStop()
        {
            // unwire receiver
            _Listener.OnReceiveRtcp -= Listener_OnReceiveRtcp;
            _Listener.OnReceiveRtp -= Listener_OnReceiveRtp;

            // destroy senders and receivers
            foreach (var receiver in Receivers)
            {
                // Iterates the Receivers snapshot because RemoveReceiver swaps _Receivers during
                // the loop.
                RemoveReceiver(receiver.RemoteSynchronizationSource);
            }
            foreach (var sender in Senders)
            {
                RemoveSender(sender.LocalSynchronizationSource);
            }
            // The default sender is destroyed separately because DoStart does not put it in
            // _Senders; it needs a prior successful DoStart, otherwise _DefaultSender is null.
            DestroySender(_DefaultSender);
            return true;
        }

        /// <summary>
        /// Called only from the RtpTransport setter while _SendersLock is held; the RTCP version
        /// below follows the same steps.
        /// </summary>
        private void UpdateSendingPrimaryIceTransport(VALMEBEX.IceLink.Transport iceTransport)
        {
            var senders = _Senders;
            if (senders != null)
            {
                foreach (var sender in senders)
                {
                    sender.RtpTransport = iceTransport;
                }
            }
            if (_DefaultSender != null)
            {
                _DefaultSender.RtpTransport = iceTransport;
            }
        }

        private void UpdateSendingSecondaryIceTransport(VALMEBEX.IceLink.Transport iceTransport)
        {
            var senders = _Senders;
            if (senders != null)
            {
                foreach (var sender in senders)
                {
                    sender.RtcpTransport = iceTransport;
                }
            }
            if (_DefaultSender != null)
            {
                _DefaultSender.RtcpTransport = iceTransport;
            }
        }


        #region Sender/Receiver

        /// <summary>
        /// Checks again under the lock before creating, then publishes a new array holding the old
        /// senders plus the new one, so readers never see a half-built array.
        /// </summary>
        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetOrAddSenderWithLock(long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId)
        {
            lock (_SendersLock)
            {
                var sender = GetSender(localSynchronizationSource);
                if (sender == null)
                {
                    sender = CreateSender(localSynchronizationSource, localRtpStreamId, localRepairedRtpStreamId);
                    var senderList = new List<Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>();
                    foreach (var s in _Senders)
                    {
                        senderList.Add(s);
                    }
                    senderList.Add(sender);
                    _Senders = senderList.ToArray();
                }
                return sender;
            }
        }

        /// <summary>
        /// Returns false for an unknown SSRC; otherwise it publishes a copy without the sender
        /// before destroying it, so lock-free readers stop seeing it first.
        /// </summary>
        private bool RemoveSender(long localSynchronizationSource)
        {
            lock (_SendersLock)
            {
                var sender = GetSender(localSynchronizationSource);
                if (sender == null)
                {
                    return false;
                }
                var senderList = new List<Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>(_Senders);
                senderList.Remove(sender);
                _Senders = senderList.ToArray();
                DestroySender(sender);
                return true;
            }
        }

        /// <summary>
        /// Each sender copies the transport's current configuration, parameters and ICE transports
        /// at creation time; later changes reach it only through the RTP and RTCP transport
        /// setters.
        /// </summary>
        private Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> CreateSender(long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId)
        {
            var sender = new Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>(Type, localSynchronizationSource, localRtpStreamId, localRepairedRtpStreamId, NackConfig, RedFecConfig, Parameters, FormatParameters, ExtensionParameters, LocalProtectionParameters, RemoteProtectionParameters, RtpTransport, RtcpTransport);
            sender.TestSendingRtpBuffer = TestSendingRtpBuffer;
            return sender;
        }

        /// <summary>
        /// Clears the test hook before Destroy so the sender no longer holds the delegate set by
        /// CreateSender.
        /// </summary>
        private void DestroySender(Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> sender)
        {
            sender.TestSendingRtpBuffer = null;
            sender.Destroy();
        }

        /// <summary>
        /// Receiver version of GetOrAddSenderWithLock, with the same lock, check and array swap.
        /// </summary>
        private Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> GetOrAddReceiverWithLock(long remoteSynchronizationSource, string remoteRtpStreamId, string remoteRepairedRtpStreamId)
        {
            lock (_ReceiversLock)
            {
                var receiver = GetReceiver(remoteSynchronizationSource);
                if (receiver == null)
                {
                    receiver = CreateReceiver(remoteSynchronizationSource, remoteRtpStreamId, remoteRepairedRtpStreamId);
                    var receiverList = new List<Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>();
                    foreach (var r in _Receivers)
                    {
                        receiverList.Add(r);
                    }
                    receiverList.Add(receiver);
                    _Receivers = receiverList.ToArray();
                }
                return receiver;
            }
        }

        /// <summary>
        /// Same order as RemoveSender: unpublish, then destroy.
        /// </summary>
        private bool RemoveReceiver(long remoteSynchronizationSource)
        {
            lock (_ReceiversLock)
            {
                var receiver = GetReceiver(remoteSynchronizationSource);
                if (receiver == null)
                {
                    return false;
                }
                var receiverList = new List<Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>>(_Receivers);
                receiverList.Remove(receiver);
                _Receivers = receiverList.ToArray();
                DestroyReceiver(receiver);
                return true;
            }
        }

        /// <summary>
        /// The delegates connect the receiver back to this transport: decoded frames go to
        /// CreateFrame and ReceiveFrame, and receiver-generated feedback goes through
        /// SendControlFrames and so through DoSendControlFrames' filtering.
        /// </summary>
        private Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> CreateReceiver(long remoteSynchronizationSource, string remoteRtpStreamId, string remoteRepairedRtpStreamId)
        {
            var receiver = new Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>(Type, remoteSynchronizationSource, remoteRtpStreamId, remoteRepairedRtpStreamId, NackConfig, RedFecConfig, JitterConfig, LegacyReceiver, Parameters, FormatParameters, ExtensionParameters, LocalProtectionParameters, RemoteProtectionParameters, CreateFrameArray);
            receiver.CreateFrame = CreateFrame;
            receiver.ReceiveFrame = ReceiveFrame;
            receiver.SendControlFrames = SendControlFrames;
            receiver.TestReceivedRtpBuffer = TestReceivedRtpBuffer;
            return receiver;
        }

        /// <summary>
        /// Clearing the delegates before Destroy stops a receiver that is shutting down from
        /// calling back into this transport.
        /// </summary>
        private void DestroyReceiver(Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> receiver)
        {
            receiver.CreateFrame = null;
            receiver.ReceiveFrame = null;
            receiver.SendControlFrames = null;
            receiver.TestReceivedRtpBuffer = null;
            receiver.Destroy();
        }

        #endregion

        #region Events

        /// <summary>
        /// Stamps arrival time from the swappable clock, finds or creates the receiver keyed by the
        /// packet header's SSRC, and passes the current RoundTripTime; a true result from
        /// ReceiveRtp asks for a report.
        /// </summary>
        private void Listener_OnReceiveRtp(InboundRtp rtp)
        {
            // set transport system timestamp
            rtp.TransportSystemTimestamp = GetInboundRtpTransportSystemTimestamp();

            // get receiver
            var localSynchronizationSource = rtp.Header.SynchronizationSource;
            var receiver = GetReceiver(localSynchronizationSource, true);

            // receive RTP packet and send report
            if (receiver.ReceiveRtp(rtp, RoundTripTime))
            {
                // SendReport is subject to the one-second limit in DoSendControlFrames when it
                // carries no frames of its own, so this does not send a report per packet.
                SendReport();
            }
        }

        /// <summary>
        /// Stamps the packet, updates the receiver's RTCP statistics when a leading SR carries a
        /// packet length, filters and dispatches the frames per stream, and only then hands what is
        /// left to ReceiveControlFrames.
        /// </summary>
        private void Listener_OnReceiveRtcp(InboundRtcp rtcp)
        {
            // set transport system timestamp
            rtcp.TransportSystemTimestamp = GetInboundRtcpTransportSystemTimestamp();

            // update packet count for last SR frame
            if (rtcp.Frames.Length > 0 && rtcp.Frames[0].PayloadType == SRControlFrame.RegisteredPayloadType)
            {
                SRControlFrame sr = rtcp.Frames[0] as SRControlFrame;
                // The length is present only if something upstream attached it under this key;
                // when it is absent the statistics step is skipped.
                object packetLengthObj = sr.GetDynamicValue("FM.IceLink.BundleTransport.RtcpPacketLengthKey");
                if (packetLengthObj != null)
                {
                    IntegerHolder rtcpPacketLengthHolder = (IntegerHolder)packetLengthObj;
                    int rtcpPacketLength = rtcpPacketLengthHolder.Value;
                    long localSynchronizationSource = sr.SynchronizationSource;
                    // Uses the SR's own SSRC and the non-creating lookup, so an SR from an unknown
                    // stream does not create a receiver.
                    var receiver = GetReceiver(localSynchronizationSource);
                    if (receiver != null)
                    {
                        receiver.UpdateRtcpReceiverStatistics(rtcpPacketLength);
                    }
                }
            }

            // process the inbound RTCP
            ProcessInboundRtcp(rtcp);

            // receive the RTCP control frames
            ReceiveControlFrames(rtcp.Frames);
        }

        #endregion

        #region Frame methods

        /// <summary>
        /// Resolves or creates the sender from the frame's SSRC and stream ids, packetizes through
        /// GetBuffer, and returns the sender's result code; a frame carrying the default SSRC uses
        /// the default sender.
        /// </summary>
        public override int DoSendFrame(TFrame frame)
        {            
            // get sender
            long localSynchronizationSource = frame.SynchronizationSource;
            string localRtpStreamId = frame.RtpStreamId;
            string localRepairedRtpStreamId = frame.RepairedRtpStreamId;
            var sender = GetSender(localSynchronizationSource, localRtpStreamId, localRepairedRtpStreamId, true);

            // packetize and fragment frame
            var buffer = frame.GetBuffer(true);
            // A frame that cannot be packetized is dropped with an error code instead of reaching
            // the sender.
            if (buffer == null)
            {
                _log.Error(_LogScope, string.Format("Discarding outbound frame for SSRC {0}. No packetized buffers.", localSynchronizationSource.ToString()));
                return SendFrameErrorNoPacketizedBuffers;
            }

            // send the frame
            int result = sender.SendFrame(frame, buffer);

            // send an SR or RR report, if applicable
            if (result == SendFrameSuccess && buffer.Format.IsInjected == false)
            {
                // Injected formats are excluded, so only real media sent successfully can trigger
                // an SR or RR.
                SendReport();
            }
            return result;
        }

        /// <summary>
        /// Filters the caller's frames, applies the report rate limit only when nothing is left,
        /// then prepends report frames and an SDES frame and sends everything through the sender
        /// named by the first report's SSRC.
        /// </summary>
        public override int DoSendControlFrames(MediaControlFrame[] controlFrames)
        {
            // make sure outbound control frames are processed by the receiver correctly
            var rtcp = new OutboundRtcp();
            // The same OutboundRtcp object carries the frames through ProcessOutboundRtcp, which
            // can replace its Frames array, so the filtered array is read back from it.
            rtcp.Frames = controlFrames;
            rtcp.TransportSystemTimestamp = GetOutboundRtcpTransportSystemTimestamp();
            ProcessOutboundRtcp(rtcp);

            // make sure it is OK
            if (rtcp.Frames.Length == 0 && !CanSendReport(rtcp.TransportSystemTimestamp))
            {
                // An empty request is a bare report; it is refused when one went out less than
                // ReportIntervalTicks ago. Feedback frames are never held back here, and reports
                // ride along with them.
                return SendFrameErrorRateLimited;
            }

            // generate report control frames
            var reportControlFrames = GetReportControlFrames(rtcp.TransportSystemTimestamp);
            // Report frames are spliced in at index 0 and the SDES frame at the index equal to the
            // number of report frames, giving report frames, then SDES, then the caller's
            // feedback.
            controlFrames = AddControlFrames(controlFrames, reportControlFrames, 0);

            // generate SDES control frame if necessary
            var sdesControlFrame = GetSdesControlFrame();
            controlFrames = AddControlFrame(controlFrames, sdesControlFrame, reportControlFrames.Length);

            // get first local synchronization source from report control frames
            var localSynchronizationSource = reportControlFrames[0].SynchronizationSource;
            // GetReportControlFrames always returns at least one frame, so index 0 is present; an
            // RR carrying the default SSRC resolves to _DefaultSender, which is null before
            // DoStart and then leads to the error below.
            var sender = GetSender(localSynchronizationSource);
            if (sender == null)
            {
                _log.Error(_LogScope, string.Format("Discarding outbound control frame(s) for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                return SendFrameErrorUnknownSynchronizationSource;
            }

            // notify subscribers that a control frame has been sent
            var onSendControlFrames = OnSendControlFrames;
            // The handler is copied to a local first so it cannot become null between the check
            // and the call.
            if (onSendControlFrames != null)
            {
                onSendControlFrames(controlFrames);
            }

            // remember the time of the last report
            _LastReportSentSystemTimestamp = rtcp.TransportSystemTimestamp;

            // send control frame
            return sender.SendControlFrames(controlFrames);
        }

        /// <summary>
        /// Compares ticks from the outbound RTCP clock. Example: last report at tick T and a
        /// request at T plus half a second gives a delta below one second, so false.
        /// </summary>
        public bool CanSendReport(long systemTimestamp)
        {
            if (_LastReportSentSystemTimestamp == -1)
            {
                return true;
            }

            long delta = systemTimestamp - _LastReportSentSystemTimestamp;
            if (delta < ReportIntervalTicks)
            {
                return false;
            }

            return true;
        }

        #region Outbound RTCP Processing

        /// <summary>
        /// Removes SR, RR and SDES frames because these are generated internally, fills in zero
        /// SSRCs with local or remote defaults, and removes feedback that names an unknown receiver
        /// or exceeds its rate limit; frames of any other payload type pass through.
        /// </summary>
        private void ProcessOutboundRtcp(OutboundRtcp rtcp)
        {
            // process outbound control frames, setting defaults as required
            for (int ii = 0; ii < rtcp.Frames.Length; ii++)
            {
                var frame = rtcp.Frames[ii];
                if (frame.PayloadType == SRControlFrame.RegisteredPayloadType)
                {
                    _log.Warn(_LogScope, string.Format("Discarding outbound SR control frame. SR control frames are generated internally."));
                    // After a removal the next frame moves into slot ii, so ii is decremented to
                    // revisit it. Example: frames [SR, PLI]; at ii 0 the SR is removed, ii becomes
                    // -1, the loop step makes it 0, and the PLI is processed.
                    rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    continue;
                }
                else if (frame.PayloadType == RRControlFrame.RegisteredPayloadType)
                {
                    _log.Warn(_LogScope, string.Format("Discarding outbound RR control frame. RR control frames are generated internally."));
                    rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    continue;
                }
                else if (frame.PayloadType == SdesControlFrame.RegisteredPayloadType)
                {
                    _log.Warn(_LogScope, string.Format("Discarding outbound SDES control frame. SDES control frames are generated internally."));
                    rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    continue;
                }
                else if (frame.PayloadType == PayloadSpecificControlFrame.RegisteredPayloadType)
                {
                    var payloadSpecificFrame = (PayloadSpecificControlFrame)frame;
                    // A zero sender SSRC falls back to the first configured sender and, if there
                    // is none, to the default SSRC, so a non-zero sender SSRC is always set.
                    if (payloadSpecificFrame.PacketSenderSynchronizationSource == 0)
                    {
                        payloadSpecificFrame.PacketSenderSynchronizationSource = FirstLocalSynchronizationSource;
                    }
                    if (payloadSpecificFrame.PacketSenderSynchronizationSource == 0)
                    {
                        payloadSpecificFrame.PacketSenderSynchronizationSource = DefaultLocalSynchronizationSource;
                    }
                    // A zero media source is filled only when there is a single receiver;
                    // otherwise it stays 0 and the lookup below is skipped, leaving senderReceiver
                    // null.
                    if (payloadSpecificFrame.MediaSourceSynchronizationSource == 0)
                    {
                        payloadSpecificFrame.MediaSourceSynchronizationSource = SingleRemoteSynchronizationSource;
                    }

                    // determine valid stream and discard if not found
                    Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> senderReceiver = null;
                    long concreteRemoteSynchronizationSource = payloadSpecificFrame.MediaSourceSynchronizationSource;
                    if (concreteRemoteSynchronizationSource > 0)
                    {
                        senderReceiver = GetReceiver(concreteRemoteSynchronizationSource);
                    }
                    // PLI is kept only for a known receiver whose CanSendPli allows one within
                    // KeyFrameIntervalTicks, about twice the RTT; extra requests are removed.
                    if (payloadSpecificFrame.FeedbackMessageType == PliControlFrame.RegisteredFeedbackMessageType)
                    {
                        if (senderReceiver == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding outbound PLI control frame for SSRC {0}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (senderReceiver.CanSendPli(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp))
                        {
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Sending PLI control frame for SSRC {0}.", concreteRemoteSynchronizationSource.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding outbound PLI control frame for SSRC {0}. Rate limit exceeded.", concreteRemoteSynchronizationSource.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == FirControlFrame.RegisteredFeedbackMessageType)
                    {
                        // FIR rate limiting also receives the sequence number, and zero entry
                        // SSRCs are filled with the receiver's remote SSRC only once the frame is
                        // allowed.
                        var fir = (FirControlFrame)payloadSpecificFrame;
                        int sequenceNumber = fir.Entry.SequenceNumber;
                        if (senderReceiver == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding outbound FIR control frame for SSRC {0}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (senderReceiver.CanSendFir(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp, sequenceNumber))
                        {
                            foreach (var entry in fir.Entries)
                            {
                                if (entry.SynchronizationSource == 0)
                                {
                                    entry.SynchronizationSource = senderReceiver.RemoteSynchronizationSource;
                                }
                            }
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Sending FIR control frame for SSRC {0} with sequence number {1}.", concreteRemoteSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding outbound FIR control frame for SSRC {0} with sequence number {1}. Rate limit exceeded.", concreteRemoteSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == LrrControlFrame.RegisteredFeedbackMessageType)
                    {
                        // LRR follows the FIR path, and each entry also gets the receiver's
                        // current payload type so the request names the format being received.
                        var lrr = (LrrControlFrame)payloadSpecificFrame;
                        int sequenceNumber = lrr.Entry.SequenceNumber;
                        if (senderReceiver == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding outbound LRR control frame for SSRC {0}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (senderReceiver.CanSendLrr(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp, sequenceNumber))
                        {
                            foreach (var entry in lrr.Entries)
                            {
                                if (entry.SynchronizationSource == 0)
                                {
                                    entry.SynchronizationSource = senderReceiver.RemoteSynchronizationSource;
                                }
                                entry.PayloadType = senderReceiver.CurrentPayloadType;
                            }
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Sending LRR control frame for SSRC {0} with sequence number {1}.", concreteRemoteSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding outbound LRR control frame for SSRC {0} with sequence number {1}. Rate limit exceeded.", concreteRemoteSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == RembControlFrame.RegisteredFeedbackMessageType)
                    {
                        // REMB does not use the media source field, which is forced to 0; instead
                        // every SSRC entry must match a receiver, or the whole frame is removed.
                        var remb = (RembControlFrame)frame;
                        remb.MediaSourceSynchronizationSource = 0;
                        foreach (var ssrc in remb.SsrcEntries)
                        {
                            senderReceiver = GetReceiver(ssrc);
                            if (senderReceiver == null)
                            {
                                _log.Warn(_LogScope, string.Format("Discarding outbound REMB control frame with SSRC entry {0} with feedback message type {1}. Unrecognized remote synchronization source.", ssrc.ToString(), payloadSpecificFrame.FeedbackMessageType.ToString()));
                                rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                                // The frame has already been removed and ii moved back, so the
                                // loop stops to avoid removing another frame for the same fault.
                                break;
                            }
                        }
                        
                    }
                    else if (senderReceiver == null)
                    {
                        // Any other payload-specific type is kept when its media source matches a
                        // receiver and removed otherwise, with no rate limit.
                        _log.Warn(_LogScope, string.Format("Discarding outbound payload-specific control frame for SSRC {0} with feedback message type {1}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString(), payloadSpecificFrame.FeedbackMessageType.ToString()));
                        rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    }
                    continue;
                }
                else if (frame.PayloadType == RtpControlFrame.RegisteredPayloadType)
                {
                    // Transport-layer feedback gets the same SSRC defaulting as payload-specific
                    // feedback.
                    var rtpFrame = (RtpControlFrame)frame;
                    if (rtpFrame.PacketSenderSynchronizationSource == 0)
                    {
                        rtpFrame.PacketSenderSynchronizationSource = FirstLocalSynchronizationSource;
                    }
                    if (rtpFrame.PacketSenderSynchronizationSource == 0)
                    {
                        rtpFrame.PacketSenderSynchronizationSource = DefaultLocalSynchronizationSource;
                    }
                    if (rtpFrame.MediaSourceSynchronizationSource == 0)
                    {
                        rtpFrame.MediaSourceSynchronizationSource = SingleRemoteSynchronizationSource;
                    }

                    // determine valid stream and discard if not found
                    Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection> senderReceiver = null;
                    long concreteRemoteSynchronizationSource = rtpFrame.MediaSourceSynchronizationSource;
                    if (concreteRemoteSynchronizationSource > 0)
                    {
                        senderReceiver = GetReceiver(concreteRemoteSynchronizationSource);
                    }
                    // Generic NACK, like other transport feedback, is removed when its media
                    // source is not a known receiver; nothing else limits it.
                    if (rtpFrame.FeedbackMessageType == GenericNackControlFrame.RegisteredFeedbackMessageType)
                    {
                        if (senderReceiver == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding outbound generic NACK control frame for SSRC {0}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (senderReceiver == null)
                    {
                        _log.Warn(_LogScope, string.Format("Discarding outbound RTP control frame for SSRC {0} with feedback message type {1}. Unrecognized remote synchronization source.", concreteRemoteSynchronizationSource.ToString(), rtpFrame.FeedbackMessageType.ToString()));
                        rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    }
                    continue;
                }
            }
        }

        #endregion

        #region Inbound RTCP Processing

        /// <summary>
        /// Routes each inbound frame to the stream it concerns, using the frame's media source or
        /// report-block SSRC as a local sender SSRC, and removes frames for unknown streams or over
        /// rate limits so ReceiveControlFrames never sees them.
        /// </summary>
        private void ProcessInboundRtcp(InboundRtcp rtcp)
        {
            for (int ii = 0; ii < rtcp.Frames.Length; ii++)
            {
                var frame = rtcp.Frames[ii];
                if (frame.PayloadType == SRControlFrame.RegisteredPayloadType)
                {
                    // An SR carries the remote sender's timing, which its receiver keeps for later
                    // reports, plus report blocks about our own senders; the SR itself is never
                    // removed here, even for an unknown SSRC.
                    var srFrame = (SRControlFrame)frame;

                    // send the sender info to the stream so that it can be use to report back
                    long remoteSynchronizationSource = srFrame.SynchronizationSource;
                    var receiver = GetReceiver(remoteSynchronizationSource);
                    if (receiver != null)
                    {
                        receiver.ProcessSRControlFrame(srFrame, rtcp.TransportSystemTimestamp);
                    }
                    else
                    {
                        _log.Warn(_LogScope, string.Format("Discarding inbound SR control frame for SSRC {0}. Unrecognized remote synchronization source.", remoteSynchronizationSource.ToString()));
                    }

                    // process each report block
                    foreach (var reportBlock in srFrame.ReportBlocks)
                    {
                        // find the sender stream
                        long localSynchronizationSource = reportBlock.SynchronizationSource;
                        // Each report block names a local sender; a block for the default SSRC
                        // reaches the default sender through GetSender.
                        var sender = GetSender(localSynchronizationSource);
                        if (sender != null)
                        {
                            // send the report block to the sender stream
                            sender.ProcessReportBlock(reportBlock, rtcp.TransportSystemTimestamp);
                            
                            // update loss-based bandwidth estimate
                            if (!_IgnoreStats)
                            {
                                // Loss from the remote side feeds the estimator only during a
                                // collection window; true is passed here, while
                                // GetReportControlFrames passes false for locally measured loss.
                                _BandwidthEstimator.UpdateLossBasedEstimatedAvailableBandwidth(reportBlock.PercentLost, true);
                            }
                        }
                        else
                        {
                            _log.Warn(_LogScope, string.Format("Discarding inbound SR report block for the local sender with SSRC {0} from the remote receiver with SSRC {1}. Unrecognized local synchronization source.", localSynchronizationSource.ToString(), srFrame.SynchronizationSource.ToString()));
                        }
                    }
                }
                else if (frame.PayloadType == RRControlFrame.RegisteredPayloadType)
                {
                    // RR blocks are handled exactly like SR blocks, with no sender info to store.
                    var rrFrame = (RRControlFrame)frame;

                    // process each report block
                    foreach (var reportBlock in rrFrame.ReportBlocks)
                    {
                        // find the sender stream
                        long localSynchronizationSource = reportBlock.SynchronizationSource;
                        var sender = GetSender(localSynchronizationSource);
                        if (sender != null)
                        {
                            
                            // send the report block to the sender stream
                            sender.ProcessReportBlock(reportBlock, rtcp.TransportSystemTimestamp);

                            // update loss-based bandwidth estimate
                            if (!_IgnoreStats)
                            {
                                _BandwidthEstimator.UpdateLossBasedEstimatedAvailableBandwidth(reportBlock.PercentLost, true);
                            }
                        }
                        else
                        {
                            _log.Warn(_LogScope, string.Format("Discarding inbound RR report block for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                        }
                    }
                }
                else if (frame.PayloadType == PayloadSpecificControlFrame.RegisteredPayloadType)
                {
                    var payloadSpecificFrame = (PayloadSpecificControlFrame)frame;
                    // For inbound feedback the media source is one of our own SSRCs, so the sender
                    // lookup uses it directly, with no defaulting.
                    long localSynchronizationSource = payloadSpecificFrame.MediaSourceSynchronizationSource;
                    var sender = GetSender(localSynchronizationSource);
                    if (payloadSpecificFrame.FeedbackMessageType == PliControlFrame.RegisteredFeedbackMessageType)
                    {
                        if (sender == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding inbound PLI control frame for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                            // Inbound PLI, FIR and LRR are kept only for a known sender that
                            // allows them within KeyFrameIntervalTicks, so repeated key frame
                            // requests within the interval are removed before
                            // ReceiveControlFrames.
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (sender.CanReceivePli(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp))
                        {
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Receiving PLI control frame for SSRC {0}.", localSynchronizationSource.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding inbound PLI control frame for SSRC {0}. Rate limit exceeded.", localSynchronizationSource.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == FirControlFrame.RegisteredFeedbackMessageType)
                    {
                        int sequenceNumber = ((FirControlFrame)payloadSpecificFrame).Entry.SequenceNumber;
                        if (sender == null)
                        {
                            _log.Warn(string.Format("Discarding inbound FIR control frame for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (sender.CanReceiveFir(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp, sequenceNumber))
                        {
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Receiving FIR control frame for SSRC {0} with sequence number {1}.", localSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding inbound FIR control frame for SSRC {0} with sequence number {1}. Rate limit exceeded.", localSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == LrrControlFrame.RegisteredFeedbackMessageType)
                    {
                        int sequenceNumber = ((LrrControlFrame)payloadSpecificFrame).Entry.SequenceNumber;
                        if (sender == null)
                        {
                            _log.Warn(string.Format("Discarding inbound LRR control frame for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else if (sender.CanReceiveLrr(KeyFrameIntervalTicks, rtcp.TransportSystemTimestamp, sequenceNumber))
                        {
                            if (_log.IsDebugEnabled)
                            {
                                _log.Debug(_LogScope, string.Format("Receiving LRR control frame for SSRC {0} with sequence number {1}.", localSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                        }
                        else
                        {
                            if (_log.IsVerboseEnabled)
                            {
                                _log.Verbose(_LogScope, string.Format("Discarding inbound LRR control frame for SSRC {0} with sequence number {1}. Rate limit exceeded.", localSynchronizationSource.ToString(), sequenceNumber.ToString()));
                            }
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                    }
                    else if (payloadSpecificFrame.FeedbackMessageType == RembControlFrame.RegisteredFeedbackMessageType)
                    {
                        // REMB goes to the estimator whether or not its media source matches a
                        // sender, and the frame stays in the list.
                        ProcessRembControlFrame((RembControlFrame)frame);
                    }
                    else if (sender == null)
                    {
                        // Other unknown payload-specific feedback is only logged and stays in the
                        // list, unlike the RTP feedback branch below.
                        _log.Warn(_LogScope, string.Format("Discarding inbound payload-specific control frame for SSRC {0} with feedback message type {1}. Unrecognized local synchronization source.", localSynchronizationSource.ToString(), payloadSpecificFrame.FeedbackMessageType.ToString()));
                    }
                    continue;
                }
                else if (frame.PayloadType == RtpControlFrame.RegisteredPayloadType)
                {
                    var rtpFrame = (RtpControlFrame)frame;
                    long localSynchronizationSource = rtpFrame.MediaSourceSynchronizationSource;
                    var sender = GetSender(localSynchronizationSource);
                    if (rtpFrame.FeedbackMessageType == GenericNackControlFrame.RegisteredFeedbackMessageType)
                    {
                        if (sender == null)
                        {
                            _log.Warn(_LogScope, string.Format("Discarding inbound generic NACK control frame for SSRC {0}. Unrecognized local synchronization source.", localSynchronizationSource.ToString()));
                            rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                        }
                        else
                        {
                            // NACKs are handled by the sender, which owns the sent packets; the
                            // frame also stays in the list for ReceiveControlFrames.
                            sender.ProcessGenericNackControlFrame((GenericNackControlFrame)rtpFrame);
                        }
                    }
                    else if (sender == null)
                    {
                        _log.Warn(_LogScope, string.Format("Discarding inbound RTP control frame for SSRC {0} with feedback message type {1}. Unrecognized local synchronization source.", localSynchronizationSource.ToString(), rtpFrame.FeedbackMessageType.ToString()));
                        rtcp.Frames = RemoveControlFrame(rtcp.Frames, ii--);
                    }
                    continue;
                }
            }
        }

        #endregion

        #region Time

        /// <summary>
        /// Minimum gap between key frame requests: twice the RTT when known, else 1000 ms,
        /// converted to ticks. Example: an RTT of 150 ms gives 300 ms worth of ticks.
        /// </summary>
        private int KeyFrameIntervalTicks
        {
            get
            {
                int keyFrameInterval;
                int rtt = RoundTripTime;
                if (rtt >= 0)
                {
                    keyFrameInterval = 2 * rtt * Constants.TicksPerMillisecond;
                }
                else
                {
                    keyFrameInterval = 1000 * Constants.TicksPerMillisecond;
                }
                return keyFrameInterval;
            }
        }

        /// <summary>
        /// Fixed at one second in ticks; CanSendReport compares against it.
        /// </summary>
        private int ReportIntervalTicks
        {
            get
            {
                return 1 * Constants.TicksPerSecond;
            }
        }

        #endregion

        #region Control Frames

        /// <summary>
        /// These helpers return new arrays from Utility.Splice, never changing the input, which is
        /// why callers always assign the result back.
        /// </summary>
        private MediaControlFrame[] AddControlFrame(MediaControlFrame[] controlFrames, MediaControlFrame addControlFrame, int index)
        {
            return Utility.Splice(controlFrames, index, new MediaControlFrame[] { addControlFrame }, CreateControlFrameArray);
        }

        private MediaControlFrame[] AddControlFrames(MediaControlFrame[] controlFrames, MediaControlFrame[] addControlFrames, int index)
        {
            return Utility.Splice(controlFrames, index, addControlFrames, CreateControlFrameArray);
        }

        /// <summary>
        /// Removes the single frame at index; ProcessOutboundRtcp and ProcessInboundRtcp pair it
        /// with ii-- to keep their loop position.
        /// </summary>
        private MediaControlFrame[] RemoveControlFrame(MediaControlFrame[] controlFrames, int index)
        {
            return Utility.Splice(controlFrames, index, 1, CreateControlFrameArray);
        }

        private MediaControlFrame[] CreateControlFrameArray(int size)
        {
            return new MediaControlFrame[size];
        }

        #endregion

        #region Reporting

        /// <summary>
        /// Sends a report.
        /// </summary>
        private void SendReport()
        {
            try
            {
                // With automatic reports disabled, packet and frame events send no SR or RR;
                // explicit control frames still carry reports through DoSendControlFrames.
                if (!DisableAutomaticReports)
                {
                    // send control frames
                    SendControlFrames(new MediaControlFrame[] { });
                }
            }
            catch (Exception ex)
            {
                // Errors are logged and swallowed so a failed report never breaks the packet or
                // frame path that triggered it.
                _log.Error(_LogScope, "Could not send SR/RR control frame.", ex);
            }
        }

        /// <summary>
        /// Gets the report control frames for either the SR or RR packet.
        /// </summary>
        private ReportControlFrame[] GetReportControlFrames(long transportSystemTimestamp)
        {
            // sender report blocks are included in the SR sent by the SR sender stream
            var reportBlockList = new List<ReportBlock>();
            // Each receiver gives at most one report block; a null means it has nothing to report,
            // and each block is also fed to the loss estimate during a collection window.
            foreach (var receiver in Receivers)
            {
                var reportBlock = receiver.GetReportBlock(transportSystemTimestamp);
                if (reportBlock != null)
                {
                    reportBlockList.Add(reportBlock);

                    // update loss-based bandwidth estimate
                    if (!_IgnoreStats)
                    { 
                        _BandwidthEstimator.UpdateLossBasedEstimatedAvailableBandwidth(reportBlock.PercentLost, false);
                    }
                }
            }

            // if (receiver) sender report blocks exist, then create an SR packet (one for each sender stream) containing (possibly) zero report blocks
            // if (receiver) sender report blocks do not exist, then create an RR packet (one for each sender stream) containing one or more report blocks
            var reportControlFrameList = new List<ReportControlFrame>();
            {
                // The blocks go to the first sender that produces an SR and the list is then
                // cleared, so each block appears once. Example: two receivers and two active
                // senders give SR 1 with 2 blocks and SR 2 with none. A sender that returns null
                // leaves the blocks for the next.
                foreach (var sender in Senders)
                {
                    var srControlFrame = sender.GetSRControlFrame(reportBlockList.ToArray(), transportSystemTimestamp);
                    if (srControlFrame != null)
                    {
                        reportControlFrameList.Add(srControlFrame);
                        reportBlockList.Clear(); // remember, one report block is only added to one SR, if a sender stream exists, otherwise, it's added to an RR
                    }
                }

                // log since all the SR processing happens in one spot, and is not obvious elsewhere
                if (_log.IsVerboseEnabled && reportControlFrameList.Count > 0)
                {
                    var ssrcs = new string[reportControlFrameList.Count];
                    int ssrcIndex = 0;
                    foreach (var reportControlFrame in reportControlFrameList)
                    {
                        ssrcs[ssrcIndex++] = reportControlFrame.SynchronizationSource.ToString();
                    }
                    _log.Verbose(_LogScope, string.Format("Generated SR control frame(s) for SSRCs {0} with {1} report block(s).", string.Join("/", ssrcs), reportControlFrameList[0].ReportBlocks.Length.ToString()));
                }

                // if no sender reports were generated, receiver reports were, so every sender must participate in the receiver report
                if (reportControlFrameList.Count == 0)
                {
                    // With no SR produced, one RR carries all blocks under the first configured
                    // sender's SSRC, or the default SSRC when there is none, so the list is never
                    // empty.
                    long localSynchronizationSource = FirstLocalSynchronizationSource;
                    if (localSynchronizationSource == 0)
                    {
                        localSynchronizationSource = DefaultLocalSynchronizationSource;
                    }
                    reportControlFrameList.Add(new RRControlFrame(reportBlockList.ToArray()) { SynchronizationSource = localSynchronizationSource });
                    if (_log.IsVerboseEnabled)
                    {
                        if (localSynchronizationSource == DefaultLocalSynchronizationSource)
                        {
                            _log.Verbose(_LogScope, string.Format("Generated RR control frame for default SSRC {0} with {1} report block(s).", localSynchronizationSource.ToString(), reportBlockList.Count.ToString()));
                        }
                        else
                        {
                            _log.Verbose(_LogScope, string.Format("Generated RR control frame for first SSRC {0} with {1} report block(s).", localSynchronizationSource.ToString(), reportBlockList.Count.ToString()));
                        }
                    }
                }

                // Always holds at least one frame, which DoSendControlFrames relies on when it
                // reads element 0.
                return reportControlFrameList.ToArray();
            }
        }

        #endregion

        #region SDES

        /// <summary>
        /// Set from outside; GetSdesControlFrame adds it to each chunk only when IncludeMidSdes is
        /// true.
        /// </summary>
        public string Mid { get; set; }

        public bool IncludeMidSdes { get; set; }

        /// <summary>
        /// Builds one chunk per sender in the Senders snapshot, so the default sender gets no
        /// chunk, and with no senders the frame has zero chunks; the mid is passed only when
        /// IncludeMidSdes is set.
        /// </summary>
        public SdesControlFrame GetSdesControlFrame()
        {
            var sdesChunkList = new List<SdesChunk>();
            foreach (var sender in Senders)
            {
                string mid = (IncludeMidSdes == true) ? Mid : null;
                sdesChunkList.Add(sender.GetSdesChunk(mid));
            }
            return new SdesControlFrame(sdesChunkList.ToArray());
        }

        #endregion

        #endregion

        #endregion
    }
}
