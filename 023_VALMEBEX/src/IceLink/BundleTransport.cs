/*
 * Routes every packet that arrives on one ICE transport to the right DTLS transport or RTP
 * listener, so several media streams can share one connection. ProcessIncomingData reads the first
 * byte and sends DTLS records to the DTLS transport. It sends RTP and RTCP to
 * DemultiplexIncomingRtpPayload, which tries RTP first and treats anything rejected there as RTCP.
 * Listeners are found through dictionaries keyed by listener id, mid, SSRC and payload type, all
 * guarded by _Lock. RTP matching also learns new SSRC mappings and writes them into those
 * dictionaries. RTCP waits in a cache until both protection parameters are set, is then decrypted
 * with one SRTP context per remote SSRC, and is split into per-listener frame lists.
 */
using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Rtcp;
using VALMEBEX.IceLink.Dtls;
using VALMEBEX.IceLink.Rtp;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Srtp;
using VALMEBEX.IceLink.Ice;
using Listener = VALMEBEX.IceLink.Rtp.Listener;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// All the listener dictionaries are read and written under _Lock; Monitor locks are
    /// re-entrant, so methods that already hold it can call helpers that take it again.
    /// </summary>
    internal class BundleTransport
    {
        /// <summary>
        /// The tag under which the RTCP packet length can be retrieved or set.
        /// </summary>
        /// <remarks>
        /// <para>This value is set by <see cref="VALMEBEX.IceLink.BundleTransport" /> on inbound sender reports.
        ///     The packet length can be retrieved using code similar to:
        /// </para>
        /// <example>
        /// IntegerHolder lengthHolder = (IntegerHolder)srControlFrame.GetDynamicValue(BundleTransport.RtcpPacketLengthTag);
        /// </example>
        /// </remarks>
        public const string RtcpPacketLengthTag = "VALMEBEX.IceLink.BundleTransport.RtcpPacketLengthKey";
        /// <summary>
        /// The id of the transport.
        /// </summary>
        public string Id { get; private set; }

        /// <summary>
        /// Volatile because every public entry point reads it without taking a lock, and Stop
        /// relies on other threads seeing the change at once.
        /// </summary>
        private volatile bool _Stopped;
        /// <summary>
        /// Fallback target used when exactly one listener is registered: any RTP packet, and an SR
        /// from any sender, is then routed to it whatever its SSRC.
        /// </summary>
        private Listener _LastListener;
        private Ice.Transport _IceTransport;
        internal Ice.Transport IceTransport
        {
            get
            {
                return _IceTransport;
            }
            set
            {
                // Only a different transport is rewired; assigning the same instance leaves the
                // handler list untouched.
                if (value != _IceTransport)
                {
                    if (_IceTransport != null)
                    {
                        _IceTransport.OnReceive -= ProcessIncomingData;
                    }
                    if (value != null)
                    {
                        // Removing before adding keeps ProcessIncomingData attached at most once,
                        // even if the handler was already on the new transport.
                        value.OnReceive -= ProcessIncomingData;
                        value.OnReceive += ProcessIncomingData;
                    }
                }
                _IceTransport = value;
            }
        }
        private Dtls.Transport _DtlsTransport;
        internal Dtls.Transport DtlsTransport
        {
            get
            {
                return _DtlsTransport;
            }
            set
            {
                _DtlsTransport = value;
            }
        }

        private HeaderExtensionRegistry _HeaderExtensionRegistry;
        /// <summary>
        /// The header extension registry.
        /// </summary>
        public HeaderExtensionRegistry HeaderExtensionRegistry
        {
            get
            {
                return _HeaderExtensionRegistry;
            }
            set
            {
                _HeaderExtensionRegistry = value;
            }
        }

        /// <summary>
        /// Both sets must be non-null before an SRTP context can be built; until then ProcessRtcp
        /// caches inbound RTCP instead of decrypting it.
        /// </summary>
        private ProtectionParameters _LocalProtectionParameters;
        private ProtectionParameters _RemoteProtectionParameters;
        /// <summary>
        /// Sets the protection parameters.
        /// </summary>
        /// <param name="localProtectionParameters">The local protection parameters.</param>
        /// <param name="remoteProtectionParameters">The remote protection parameters.</param>
        public void SetProtectionParameters(ProtectionParameters localProtectionParameters, ProtectionParameters remoteProtectionParameters)
        {
            _LocalProtectionParameters = localProtectionParameters;
            _RemoteProtectionParameters = remoteProtectionParameters;
        }

        private object _Lock = new object();
        private Dictionary<string, Listener> _Listeners = new Dictionary<string, Listener>();
        /// <summary>
        /// Maps a media id from SDP or the RTP mid header extension to a listener id.
        /// </summary>
        private Dictionary<string, string> _ListenerIdByMid = new Dictionary<string, string>();
        /// <summary>
        /// Holds the local and remote SSRCs given at registration, plus SSRCs learned from a mid
        /// match; report blocks and FIR/LRR entries are routed only through this map.
        /// </summary>
        private Dictionary<long, string> _ListenerIdBySsrc = new Dictionary<long, string>();
        /// <summary>
        /// A list with one id enables payload-type matching for that type; once a second listener
        /// registers the same type, the list holds two or more ids and matching for it is turned
        /// off.
        /// </summary>
        private Dictionary<int, List<string>> _ListenerIdsByPt = new Dictionary<int, List<string>>();
        /// <summary>
        /// Remembers which remote SSRC was learned through each payload type, so that mapping can
        /// be dropped if the type later becomes shared.
        /// </summary>
        private Dictionary<int, LongHolder> _RemoteSsrcByPt = new Dictionary<int, LongHolder>();
        /// <summary>
        /// SSRCs learned through payload-type matching; both FindListener and RTCP distribution
        /// check this map after _ListenerIdBySsrc.
        /// </summary>
        private Dictionary<long, string> _ListenerIdByRemoteSsrcViaPt = new Dictionary<long, string>();

        private static ILog _log = Log.GetLogger(typeof(BundleTransport));

        /// <summary>
        /// Instantiate a new Bundle Transport.
        /// </summary>
        /// <param name="iceTransport">The ice transport to use.</param>
        /// <param name="dtlsTransport">The dtls transport to use.</param>
        public BundleTransport(Ice.Transport iceTransport, Dtls.Transport dtlsTransport)
        {
            Id = Utility.GenerateId();
            IceTransport = iceTransport;
            DtlsTransport = dtlsTransport;
        }

        /// <summary>
        /// Process incoming data.
        /// </summary>
        /// <param name="buffer">The data.</param>
        public void ProcessIncomingData(DataBuffer buffer)
        {
            if (buffer == null)
            {
                return;
            }

            if (_Stopped)
            {
                return;
            }

            // The first byte separates the protocols that can share the port, following the ranges
            // used for STUN, ZRTP, DTLS, TURN channels and RTP/RTCP multiplexing.
            int firstByte = buffer.Read8(0);

            // Inspect header to determine packet type (stun, rtp/rtcp, dtls, turn).
            if (firstByte <= 3)
            {
                _log.Debug(Id, string.Format("Discarding packet with unexpected first byte {0} (indicates STUN).", firstByte.ToString()));
                return;
            }
            else if (firstByte >= 16 && firstByte <= 19)
            {
                _log.Debug(Id, string.Format("Discarding packet with unexpected first byte {0} (indicates ZRTP).", firstByte.ToString()));
                return;
            }
            else if (firstByte >= 20 && firstByte <= 63)
            {
                // Process as DTLS data.
                _DtlsTransport.ProcessReceive(buffer);
            }
            else if (firstByte >= 64 && firstByte <= 79)
            {
                _log.Debug(Id, string.Format("Discarding packet with unexpected first byte {0} (indicates TURN).", firstByte.ToString()));
                return;
            }
            else if (firstByte >= 128 && firstByte <= 191)
            {
                // Process as RTP/RTCP data.
                DemultiplexIncomingRtpPayload(buffer);
            }
            else
            {
                _log.Debug(Id, string.Format("Discarding packet with unexpected first byte {0}.", firstByte.ToString()));
                return;
            }

            if (_Stopped)
            {
                Stop();
            }
        }

        /// <summary>
        /// Adds an RtpListener to the transport.
        /// </summary>
        /// <param name="listener">The Rtp Listener.</param>
        /// <param name="mid">The mid.</param>
        public void AddRtpListener(Listener listener, string mid)
        {
            if (_Stopped)
            {
                return;
            }

            lock (_Lock)
            {
                // The most recently added listener becomes the single-listener fallback.
                _LastListener = listener;
                _Listeners[listener.Id] = listener;
                if (mid != null)
                {
                    // A null mid registers the listener by id only, so only the fallback, SSRC or
                    // payload-type routes can reach it.
                    _ListenerIdByMid[mid] = listener.Id;
                }
            }

            if (_Stopped)
            {
                Stop();
            }
        }

        /// <summary>
        /// Removes an RtpListener from the transport.
        /// </summary>
        /// <param name="mid">The mid.</param>
        public void RemoveRtpListener(string mid)
        {
            if (_Stopped)
            {
                return;
            }

            lock (_Lock)
            {
                if (mid != null)
                {
                    string listenerId = null;
                    // Removal works only through the mid map; a listener registered without a mid
                    // cannot be removed here.
                    if (_ListenerIdByMid.TryGetValue(mid, out listenerId))
                    {
                        _Listeners.Remove(listenerId);
                        _ListenerIdByMid.Remove(mid);
                    }
                }

                // Clears the single-listener fallback when no listeners remain. With exactly one
                // left, that listener becomes the remembered one.
                if (_Listeners.Count == 0)
                {
                    _LastListener = null;
                }
                else if (_Listeners.Count == 1)
                {
                    // Count is exactly one here, so the loop assigns the only remaining listener.
                    foreach (Listener remaining in _Listeners.Values)
                    {
                        _LastListener = remaining;
                    }
                }
            }

            if (_Stopped)
            {
                Stop();
            }
        }

        /// <summary>
        /// Adds an RtpListener to the transport.
        /// </summary>
        /// <param name="listener">The Rtp Listener.</param>
        /// <param name="localSsrcs">The local ssrcs.</param>
        /// <param name="remoteSsrcs">The remote ssrcs.</param>
        /// <param name="payloadTypes">The payload types.</param>
        public void AddRtpListener(Listener listener, long[] localSsrcs, long[] remoteSsrcs, int[] payloadTypes)
        {
            if (_Stopped)
            {
                return;
            }

            lock (_Lock)
            {
                // Registering the same listener id again replaces the earlier entry.
                _Listeners[listener.Id] = listener;
                _LastListener = listener;

                if (localSsrcs != null)
                {
                    foreach (long localSsrc in localSsrcs)
                    {
                        // Local and remote SSRCs share one map, so inbound RTP from a remote SSRC
                        // and report blocks naming a local SSRC both resolve to this listener.
                        _ListenerIdBySsrc[localSsrc] = listener.Id;
                    }
                }

                if (remoteSsrcs != null)
                {
                    foreach (long remoteSsrc in remoteSsrcs)
                    {
                        _ListenerIdBySsrc[remoteSsrc] = listener.Id;
                    }
                }
            }

            if (payloadTypes != null)
            {
                foreach (int payloadType in payloadTypes)
                {
                    // The lock is taken once per payload type rather than for the whole loop.
                    lock (_Lock)
                    {
                        bool duplicated = false;
                        foreach (int pt in _ListenerIdsByPt.Keys)
                        {
                            if (pt == payloadType)
                            {
                                List<string> listenerIds = _ListenerIdsByPt[payloadType];
                                // A type counts as duplicated only if its first holder is a
                                // different listener; each such registration appends another id,
                                // so a list such as [A, B] disables matching for that type.
                                if (listenerIds.Count > 0 && listenerIds[0] != listener.Id)
                                {
                                    // Store the disabled entry.
                                    duplicated = true;
                                    listenerIds.Add(listener.Id);
                                }
                            }
                        }
                        if (duplicated)
                        {
                            _log.Debug(string.Format("Payload type {0} is already registered for an RTP Listener. Payload type matching will not be available for this payload type.", payloadType.ToString()));
                            LongHolder ssrcHolder = null;
                            // Any SSRC already learned through this payload type is forgotten, so
                            // later packets from it must match by SSRC, mid or the fallback.
                            if (_RemoteSsrcByPt.TryGetValue(payloadType, out ssrcHolder))
                            {
                                _RemoteSsrcByPt.Remove(payloadType);
                                _ListenerIdByRemoteSsrcViaPt.Remove(ssrcHolder.Value);
                            }
                            continue;
                        }
                        // Reached when the type is new or its first holder is this same listener;
                        // in both cases the list is replaced by one containing only this listener,
                        // so a re-registration by A after [A, B] restores [A] and re-enables
                        // matching.
                        List<string> newListenerIds = new List<string>();
                        newListenerIds.Add(listener.Id);
                        _ListenerIdsByPt[payloadType] = newListenerIds;
                    }
                }
            }

            if (_Stopped)
            {
                Stop();
            }
        }

        internal void DemultiplexIncomingRtpPayload(DataBuffer buffer)
        {
            // ProcessRtp returns false only when the header cannot be RTP, so an RTP packet with
            // no matching listener is dropped and never retried as RTCP.
            if (!ProcessRtp(buffer))
            {
                ProcessRtcp(buffer);
            }
        }

        /// <summary>
        /// Callers must hold _Lock. The single-listener fallback is tried first, then the SSRC map,
        /// then SSRCs learned by payload type; null means none matched.
        /// </summary>
        private Listener FindListener(long ssrc)
        {
            Listener listener = null;

            if (_Listeners.Count == 1 && _LastListener != null)
            {
                listener = _LastListener;
            }
            if (listener == null)
            {
                string listenerId = null;
                if (_ListenerIdBySsrc.TryGetValue(ssrc, out listenerId))
                {
                    _Listeners.TryGetValue(listenerId, out listener);
                }
            }
            if (listener == null)
            {
                string listenerId = null;
                if (_ListenerIdByRemoteSsrcViaPt.TryGetValue(ssrc, out listenerId))
                {
                    _Listeners.TryGetValue(listenerId, out listener);
                }
            }

            return listener;
        }
        /// <summary>
        /// Each successful mid or payload-type match stores the SSRC, so later packets from that
        /// SSRC are resolved by the cheaper FindListener(ssrc) lookup.
        /// </summary>
        private Listener FindListener(long ssrc, int pt, string mid)
        {
            Listener listener = FindListener(ssrc);

            if (listener == null && mid != null)
            {
                string listenerId = null;
                if (_ListenerIdByMid.TryGetValue(mid, out listenerId) && _Listeners.TryGetValue(listenerId, out listener))
                {
                    _log.Debug(Id, string.Format("Associated SSRC {0} with stream having mid {1}.", ssrc.ToString(), mid));
                    // Records the SSRC in the main SSRC map, which also makes RTCP report blocks
                    // and FIR/LRR entries for it routable.
                    _ListenerIdBySsrc[ssrc] = listenerId;
                }
            }

            if (listener == null)
            {
                lock (_Lock)
                {
                    List<string> listenerIds = null;
                    // Matches only when exactly one listener holds the payload type. The count is
                    // tested before the listener is assigned, so with two or more ids none is
                    // returned.
                    if (_ListenerIdsByPt.TryGetValue(pt, out listenerIds) && listenerIds.Count > 0 && listenerIds.Count < 2 && _Listeners.TryGetValue(listenerIds[0], out listener))
                    {
                        _log.Debug(Id, string.Format("Associated SSRC {0} with stream having payload type {1}.", ssrc.ToString(), pt.ToString()));
                        // A second SSRC learned for the same payload type replaces the
                        // _RemoteSsrcByPt entry but leaves the earlier SSRC in
                        // _ListenerIdByRemoteSsrcViaPt.
                        _RemoteSsrcByPt[pt] = new LongHolder(ssrc);
                        _ListenerIdByRemoteSsrcViaPt[ssrc] = listenerIds[0];
                    }
                }
            }

            return listener;
        }

        private bool ProcessRtp(DataBuffer buffer)
        {
            RtpPacketHeader rtpHeader = RtpPacketHeader.ReadFrom(buffer);
            // RTCP packet types 200 to 207 read as an RTP header give a marker bit of 1 and
            // payload type 72 to 79. Rejecting payload types 66 to 95 makes those buffers fall
            // through to ProcessRtcp.
            if (rtpHeader == null || rtpHeader.Version != 2 || (rtpHeader.PayloadType >= 66 && rtpHeader.PayloadType <= 95))
            {
                return false;
            }

            // Stash current system time.
            long networkSystemTimestamp = ManagedStopwatch.GetTimestamp();

            long ssrc = rtpHeader.SynchronizationSource;
            string mid = null;

            RawHeaderExtension rawHeaderExt = rtpHeader.HeaderExtension as RawHeaderExtension;
            // The mid is parsed only when header extensions have been negotiated; otherwise
            // routing uses SSRC, payload type and the fallback.
            if (rawHeaderExt != null && HeaderExtensionRegistry != null && HeaderExtensionRegistry.NumberOfNegotiatedExtensions > 0)
            {
                HeaderExtension headerExt = HeaderExtension.ParseRawHeaderExtension(rawHeaderExt, HeaderExtensionRegistry);
                if (headerExt != null)
                {
                    HeaderSdesMid headerMid = headerExt.SdesMid;
                    if (headerMid != null)
                    {
                        mid = headerMid.Identifier;
                    }
                }
            }

            int pt = rtpHeader.PayloadType;

            Listener listener = null;
            lock (_Lock)
            {
                listener = FindListener(ssrc, pt, mid);

                if (listener == null && _Listeners.Count == 1 && _LastListener != null)
                {
                    listener = _LastListener;
                }
            }

            if (listener == null)
            {
                if (mid == null)
                {
                    _log.Debug(Id, string.Format("Discarding RTP packet with unrecognized SSRC {0} and payload type {1}.", ssrc.ToString(), pt.ToString()));
                }
                else
                {
                    _log.Debug(Id, string.Format("Discarding RTP packet with unrecognized SSRC {0}, payload type {1} and mid {2}.", ssrc.ToString(), pt.ToString(), mid));
                }
            }
            else
            {
                listener.ProcessRtp(new InboundRtp() { Header = rtpHeader, Buffer = buffer, NetworkSystemTimestamp = networkSystemTimestamp });
            }

            // True means the buffer was RTP, whether or not a listener took it.
            return true;
        }

        /// <summary>
        /// Contains compares references, so a frame listed under several SSRCs that map to the same
        /// listener, such as a BYE or REMB, is delivered to it once.
        /// </summary>
        private void AddToDistributionList(Dictionary<string, List<MediaControlFrame>> distributionHash, string id, MediaControlFrame frame)
        {
            List<MediaControlFrame> frames = null;
            if (distributionHash.TryGetValue(id, out frames))
            {
                if (!frames.Contains(frame))
                {
                    frames.Add(frame);
                }
            }
            else
            {
                frames = new List<MediaControlFrame>();
                frames.Add(frame);
                distributionHash[id] = frames;
            }
        }

        /// <summary>
        /// An SSRC found in neither the registered nor the payload-type-learned map is dropped
        /// silently.
        /// </summary>
        private void AddToDistributionList(Dictionary<string, List<MediaControlFrame>> distributionHash, long ssrc, MediaControlFrame frame)
        {
            string id = null;
            if (_ListenerIdBySsrc.TryGetValue(ssrc, out id) || _ListenerIdByRemoteSsrcViaPt.TryGetValue(ssrc, out id))
            {
                AddToDistributionList(distributionHash, id, frame);
            }
        }

        private static void AddEntryToEntries(Dictionary<string, List<ControlFrameEntry>> entries, string id, ControlFrameEntry entry)
        {
            List<ControlFrameEntry> entrysForId = null;
            if (entries.TryGetValue(id, out entrysForId))
            {
                entrysForId.Add(entry);
            }
            else
            {
                entrysForId = new List<ControlFrameEntry>();
                entrysForId.Add(entry);
                entries[id] = entrysForId;
            }
        }

        /// <summary>
        /// Groups the frame's report blocks by the listener that owns each block's SSRC; blocks for
        /// unknown SSRCs are logged and discarded.
        /// </summary>
        private Dictionary<string, List<ControlFrameEntry>> ProcessReportControlFrame(ReportControlFrame frame)
        {
            long senderSsrc = frame.SynchronizationSource;
            ReportBlock[] reportBlocks = frame.ReportBlocks;
            Dictionary<string, List<ControlFrameEntry>> entries = new Dictionary<string, List<ControlFrameEntry>>();
            foreach (ReportBlock reportBlock in reportBlocks)
            {
                long ssrc = reportBlock.SynchronizationSource;

                string id = null;
                if (_ListenerIdBySsrc.TryGetValue(ssrc, out id))
                {
                    AddEntryToEntries(entries, id, reportBlock);
                }
                else
                {
                    _log.Warn(senderSsrc.ToString(), string.Format("Discarding report block for unrecognized SSRC {0}.", ssrc.ToString()));
                }
            }
            return entries;
        }

        private Dictionary<string, List<ControlFrameEntry>> ProcessLrrControlFrame(LrrControlFrame frame)
        {
            long senderSsrc = frame.PacketSenderSynchronizationSource;
            LrrEntry[] lrrEntries = frame.Entries;
            Dictionary<string, List<ControlFrameEntry>> entries = new Dictionary<string, List<ControlFrameEntry>>();
            foreach (LrrEntry lrrEntry in lrrEntries)
            {
                long ssrc = lrrEntry.SynchronizationSource;

                string id = null;
                if (_ListenerIdBySsrc.TryGetValue(ssrc, out id))
                {
                    AddEntryToEntries(entries, id, lrrEntry);
                }
                else
                {
                    _log.Warn(senderSsrc.ToString(), string.Format("Discarding LRR entry for unrecognized SSRC {0}.", ssrc.ToString()));
                }
            }
            return entries;
        }

        private Dictionary<string, List<ControlFrameEntry>> ProcessFirControlFrame(FirControlFrame frame)
        {
            long senderSsrc = frame.PacketSenderSynchronizationSource;
            FirEntry[] firEntries = frame.Entries;
            Dictionary<string, List<ControlFrameEntry>> entries = new Dictionary<string, List<ControlFrameEntry>>();
            foreach (FirEntry firEntry in firEntries)
            {
                long mediaSenderSsrc = firEntry.SynchronizationSource;
                long ssrc = firEntry.SynchronizationSource;

                string id = null;
                if (_ListenerIdBySsrc.TryGetValue(ssrc, out id))
                {
                    AddEntryToEntries(entries, id, firEntry);
                }
                else
                {
                    _log.Warn(senderSsrc.ToString(), string.Format("Discarding FIR entry for unrecognized SSRC {0}.", mediaSenderSsrc.ToString()));
                }
            }
            return entries;
        }

        /// <summary>
        /// Must run under _Lock because it reads the listener maps and FindListener may learn
        /// nothing but still reads shared state. The result maps listener id to the frames that
        /// listener should receive. SSRC-addressed frames are forwarded as is, and SR, RR, FIR and
        /// LRR frames are rebuilt per listener so each listener sees only its own entries.
        /// </summary>
        private Dictionary<string, List<MediaControlFrame>> ParseMediaControlFrames(MediaControlFrame[] frames, long remoteSsrc, int length)
        {
            Dictionary<string, List<MediaControlFrame>> distributionHash = new Dictionary<string, List<MediaControlFrame>>();
            foreach (MediaControlFrame rcf in frames)
            {
                int pt = rcf.PayloadType;

                if (pt == SRControlFrame.RegisteredPayloadType)
                {
                    SRControlFrame srFrame = (SRControlFrame)rcf;
                    // Tagged on the incoming frame with the full compound buffer length. The
                    // rebuilt frame passed to listeners is a new object and is tagged too.
                    srFrame.SetDynamicValue(RtcpPacketLengthTag, new IntegerHolder(length));
                    long senderSsrc = srFrame.SynchronizationSource;

                    // The sender SSRC is the remote source, so only the fallback, registered
                    // remote SSRCs or payload-type-learned SSRCs can match it; a mid match does
                    // not apply here.
                    Listener listener = FindListener(senderSsrc);

                    // Process sender report.
                    if (listener != null)
                    {
                        // The rebuilt SR carries only the sender information, because its report
                        // blocks are split out below into per-listener RR frames.
                        SRControlFrame newSrFrame = new SRControlFrame(senderSsrc, srFrame.NtpTimestamp, srFrame.RtpTimestamp, srFrame.PacketCount, srFrame.OctetCount);
                        newSrFrame.SetDynamicValue(RtcpPacketLengthTag, new IntegerHolder(length));
                        AddToDistributionList(distributionHash, listener.Id, newSrFrame);
                    }

                    // Process included reports.
                    Dictionary<string, List<ControlFrameEntry>> entries = ProcessReportControlFrame(srFrame);
                    foreach (string id in entries.Keys)
                    {
                        List<ControlFrameEntry> entriesForId = entries[id];
                        ReportBlock[] reportBlocks = new ReportBlock[entriesForId.Count];
                        for (int i = 0; i < reportBlocks.Length; i++)
                        {
                            reportBlocks[i] = (ReportBlock)entriesForId[i];
                        }
                        // The RR keeps the SR sender's SSRC, so a receiving listener can tell
                        // which remote source produced the reports.
                        RRControlFrame rrFrame = new RRControlFrame(reportBlocks) { SynchronizationSource = senderSsrc };
                        AddToDistributionList(distributionHash, id, rrFrame);
                    }
                }
                else if (pt == RRControlFrame.RegisteredPayloadType)
                {
                    RRControlFrame rrFrame = (RRControlFrame)rcf;
                    Dictionary<string, List<ControlFrameEntry>> entries = ProcessReportControlFrame(rrFrame);
                    foreach (string id in entries.Keys)
                    {
                        List<ControlFrameEntry> entriesForId = entries[id];
                        ReportBlock[] reportBlocks = new ReportBlock[entriesForId.Count];
                        for (int i = 0; i < reportBlocks.Length; i++)
                        {
                            reportBlocks[i] = (ReportBlock)entriesForId[i];
                        }
                        // Unlike the SR path above, this rebuilt RR is created without setting
                        // SynchronizationSource.
                        RRControlFrame newRrFrame = new RRControlFrame(reportBlocks);
                        AddToDistributionList(distributionHash, id, newRrFrame);
                    }
                }
                else if (pt == SdesControlFrame.RegisteredPayloadType)
                {
                    // SDES is routed by the SSRC in the compound packet's first header, not by the
                    // chunks it contains.
                    AddToDistributionList(distributionHash, remoteSsrc, rcf);
                }
                else if (pt == ByeControlFrame.RegisteredPayloadType)
                {
                    ByeControlFrame byeFrame = (ByeControlFrame)rcf;
                    foreach (long source in byeFrame.Sources)
                    {
                        AddToDistributionList(distributionHash, source, rcf);
                    }
                }
                else if (pt == AppControlFrame.RegisteredPayloadType)
                {
                    AppControlFrame appFrame = (AppControlFrame)rcf;
                    long ssrc = appFrame.SynchronizationSource;
                    AddToDistributionList(distributionHash, ssrc, rcf);
                }
                else if (pt == PayloadSpecificControlFrame.RegisteredPayloadType)
                {
                    // For payload-specific feedback, the low five bits of the first byte are the
                    // feedback message type, which selects REMB, FIR, LRR or a plain media-source
                    // route.
                    if (rcf.Byte1Last5Bits == RembControlFrame.RegisteredFeedbackMessageType)
                    {
                        RembControlFrame rembFrame = (RembControlFrame)rcf;
                        foreach (long ssrc in rembFrame.SsrcEntries)
                        {
                            AddToDistributionList(distributionHash, ssrc, rcf);
                        }
                    }
                    else if (rcf.Byte1Last5Bits == FirControlFrame.RegisteredFeedbackMessageType)
                    {
                        FirControlFrame firFrame = (FirControlFrame)rcf;
                        Dictionary<string, List<ControlFrameEntry>> entries = ProcessFirControlFrame(firFrame);
                        foreach (string id in entries.Keys)
                        {
                            List<ControlFrameEntry> entriesForId = entries[id];
                            FirEntry[] firEntries = new FirEntry[entriesForId.Count];
                            // With several entries for one listener, the media source ends up as
                            // the SSRC of the last entry; it stays 0 only if the list were empty.
                            long mediaSourceSynchronizationSource = 0;
                            for (int i = 0; i < firEntries.Length; i++)
                            {
                                firEntries[i] = (FirEntry)entriesForId[i];
                                mediaSourceSynchronizationSource = firEntries[i].SynchronizationSource;
                            }
                            FirControlFrame newFirFrame = new FirControlFrame(firEntries);
                            newFirFrame.MediaSourceSynchronizationSource = mediaSourceSynchronizationSource;
                            // The packet sender is set to the compound packet's header SSRC, not
                            // the sender SSRC in the original FIR.
                            newFirFrame.PacketSenderSynchronizationSource = remoteSsrc;
                            AddToDistributionList(distributionHash, id, newFirFrame);
                        }
                    }
                    else if (rcf.Byte1Last5Bits == LrrControlFrame.RegisteredFeedbackMessageType)
                    {
                        LrrControlFrame lrrFrame = (LrrControlFrame)rcf;
                        Dictionary<string, List<ControlFrameEntry>> entries = ProcessLrrControlFrame(lrrFrame);
                        foreach (string id in entries.Keys)
                        {
                            List<ControlFrameEntry> entriesForId = entries[id];
                            LrrEntry[] lrrEntries = new LrrEntry[entriesForId.Count];
                            long mediaSourceSynchronizationSource = 0;
                            for (int i = 0; i < lrrEntries.Length; i++)
                            {
                                lrrEntries[i] = (LrrEntry)entriesForId[i];
                                mediaSourceSynchronizationSource = lrrEntries[i].SynchronizationSource;
                            }
                            LrrControlFrame newLrrFrame = new LrrControlFrame(lrrEntries);
                            newLrrFrame.MediaSourceSynchronizationSource = mediaSourceSynchronizationSource;
                            newLrrFrame.PacketSenderSynchronizationSource = remoteSsrc;
                            AddToDistributionList(distributionHash, id, newLrrFrame);
                        }
                    }
                    else
                    {
                        // PLI, SLI (unknown MSI) and others.
                        long ssrc = ((PayloadSpecificControlFrame)rcf).MediaSourceSynchronizationSource;
                        AddToDistributionList(distributionHash, ssrc, rcf);
                    }
                }
                else if (pt == RtpControlFrame.RegisteredPayloadType)
                {
                    // Transport-layer feedback, such as NACK, is routed by its media source SSRC.
                    long mediaSourceSynchronizationSource = ((RtpControlFrame)rcf).MediaSourceSynchronizationSource;
                    AddToDistributionList(distributionHash, mediaSourceSynchronizationSource, rcf);
                }
                else
                {
                    // Anything unknown will essentially serve as a bypass for this demultiplexer.
                    AddToDistributionList(distributionHash, remoteSsrc, rcf);
                }
            }
            return distributionHash;
        }

        /// <summary>
        /// Copy-on-write array: readers scan the current array without a lock, and writers replace
        /// it with a new array under _SrtpContextsLock.
        /// </summary>
        private object _SrtpContextsLock = new object();
        private Context[] _SrtpContexts = new Context[0];

        private Context GetSrtpContext(long remoteSynchronizationSource)
        {
            return GetSrtpContext(remoteSynchronizationSource, false);
        }

        /// <summary>
        /// The lock-free scan may miss a context being added at the same moment; the locked path
        /// repeats the search before creating one, so no second context is made for an SSRC.
        /// </summary>
        private Context GetSrtpContext(long remoteSynchronizationSource, bool create)
        {
            foreach (Context srtpContext in _SrtpContexts)
            {
                if (srtpContext.RemoteSynchronizationSource == remoteSynchronizationSource)
                {
                    return srtpContext;
                }
            }
            if (!create)
            {
                return null;
            }
            return GetOrAddSrtpContextWithLock(remoteSynchronizationSource);
        }

        /// <summary>
        /// Returns null while either protection parameter set is missing, which DoProcessRtcp
        /// reports as a missing decryption context.
        /// </summary>
        private Context GetOrAddSrtpContextWithLock(long remoteSynchronizationSource)
        {
            lock (_SrtpContextsLock)
            {
                Context srtpContext = GetSrtpContext(remoteSynchronizationSource);
                if (srtpContext == null)
                {
                    srtpContext = CreateSrtpContext(remoteSynchronizationSource);
                    if (srtpContext == null)
                    {
                        return null;
                    }
                    // Building a new array instead of resizing keeps any array a reader is
                    // scanning unchanged.
                    List<Context> srtpContexts = new List<Context>();
                    foreach (Context context in _SrtpContexts)
                    {
                        srtpContexts.Add(context);
                    }
                    srtpContexts.Add(srtpContext);
                    _SrtpContexts = srtpContexts.ToArray();
                }
                return srtpContext;
            }
        }

        /// <summary>
        /// Destroys the context found for the SSRC and returns whether one existed; the array
        /// itself is not changed here.
        /// </summary>
        private bool RemoveSrtpContext(long remoteSynchronizationSource)
        {
            lock (_SrtpContextsLock)
            {
                Context srtpContext = GetSrtpContext(remoteSynchronizationSource);
                if (srtpContext == null)
                {
                    return false;
                }
                DestroySrtpContext(srtpContext);
                return true;
            }
        }

        /// <summary>
        /// The two fields are read once into locals, so a concurrent SetProtectionParameters cannot
        /// change them between the null check and their use.
        /// </summary>
        private Context CreateSrtpContext(long remoteSynchronizationSource)
        {
            ProtectionParameters localProtectionParameters = _LocalProtectionParameters;
            if (localProtectionParameters == null)
            {
                return null;
            }
            ProtectionParameters remoteProtectionParameters = _RemoteProtectionParameters;
            if (remoteProtectionParameters == null)
            {
                return null;
            }
            // Every context uses the same keys and salts and differs only in the remote SSRC it is
            // filed under.
            return new Context(
                localProtectionParameters.ProtectionProfileString,
                localProtectionParameters.Key,
                localProtectionParameters.Salt,
                remoteProtectionParameters.Key,
                remoteProtectionParameters.Salt)
            {
                RemoteSynchronizationSource = remoteSynchronizationSource
            };
        }

        private void DestroySrtpContext(Context srtpContext)
        {
            srtpContext.Destroy();
        }

        /// <summary>
        /// Called with each raw RTCP buffer, still encrypted, before any header validation; this
        /// includes cached buffers when they are replayed.
        /// </summary>
        internal Action1<DataBuffer> OnProcessRtcpBuffer;
        internal int CachedRtcpBufferCount
        {
            get
            {
                return _CachedRtcpBuffers.Count;
            }
        }
        private List<DataBuffer> _CachedRtcpBuffers = new List<DataBuffer>();
        /// <summary>
        /// Keep holds on to the buffer beyond the receive callback; each Keep is matched by the
        /// Free in ClearCachedRtcpBuffers.
        /// </summary>
        private bool CacheRtcp(DataBuffer rtcpBuffer)
        {
            rtcpBuffer.Keep();
            _CachedRtcpBuffers.Add(rtcpBuffer);
            return true;
        }
        private void ClearCachedRtcpBuffers()
        {
            foreach (DataBuffer cachedRtcpBuffer in _CachedRtcpBuffers)
            {
                cachedRtcpBuffer.Free();
            }
            _CachedRtcpBuffers.Clear();
        }
        /// <summary>
        /// Replays the cached buffers in arrival order, then releases them all, including any that
        /// failed to decrypt.
        /// </summary>
        private void UncacheRtcpPackets()
        {
            foreach (DataBuffer cachedRtcpBuffer in _CachedRtcpBuffers)
            {
                DoProcessRtcp(cachedRtcpBuffer);
            }
            ClearCachedRtcpBuffers();
        }
        /// <summary>
        /// Set while ProcessRtcp runs so Stop can wait for it before freeing the cached buffers and
        /// destroying contexts.
        /// </summary>
        private volatile bool _ProcessingRtcp;
        private bool ProcessRtcp(DataBuffer rtcpBuffer)
        {
            if (_Stopped)
            {
                return false;
            }

            _ProcessingRtcp = true;
            try
            {
                // Checked again after raising the flag: if Stop set _Stopped between the two
                // checks, it is either already waiting on _ProcessingRtcp or this check sees the
                // stop.
                if (_Stopped)
                {
                    return false;
                }
                // Keys are not known yet, typically because the DTLS handshake has not finished,
                // so the packet is kept for later instead of being discarded.
                if (_LocalProtectionParameters == null || _RemoteProtectionParameters == null)
                {
                    CacheRtcp(rtcpBuffer);
                }
                else
                {
                    // Cached packets are handled before the current one so listeners see RTCP in
                    // arrival order.
                    if (_CachedRtcpBuffers.Count > 0)
                    {
                        UncacheRtcpPackets();
                    }
                    DoProcessRtcp(rtcpBuffer);
                }
                return true;
            }
            finally
            {
                _ProcessingRtcp = false;
            }
        }
        private bool DoProcessRtcp(DataBuffer rtcpBuffer)
        {
            Action1<DataBuffer> onProcessRtcpBuffer = OnProcessRtcpBuffer;
            if (onProcessRtcpBuffer != null)
            {
                onProcessRtcpBuffer(rtcpBuffer);
            }

            ReportPacketHeader header = ReportPacketHeader.ReadFrom(rtcpBuffer);
            // The declared length is in 32-bit words minus one; for example a Length of 6 needs (6
            // + 1) * 4 = 28 bytes, and a shorter buffer is rejected.
            if (header == null ||
                header.Version != 2 ||
                (header.Length + 1) * 4 > rtcpBuffer.Length)
            {
                return false;
            }

            // Stash current system time.
            long networkSystemTimestamp = ManagedStopwatch.GetTimestamp();

            long remoteSsrc = header.SynchronizationSource;

            // The context is chosen by the SSRC of the first packet in the compound and is created
            // on first use once keys are set.
            Context srtpContext = GetSrtpContext(remoteSsrc, true);
            if (srtpContext == null)
            {
                _log.Warn(remoteSsrc.ToString(), "Discarding inbound control frame(s). Missing decryption context.");
                return false;
            }

            Packet[] packets = srtpContext.DecryptRtcp(rtcpBuffer);
            if (packets == null)
            {
                _log.Warn(remoteSsrc.ToString(), "Discarding inbound control frame(s). Decryption failed.");
                return false;
            }

            // The distribution lists are built under the lock, but listeners are called outside it
            // so their handlers do not run while the maps are locked.
            MediaControlFrame[] frames = MediaControlFrame.Parse(packets);
            Dictionary<string, List<MediaControlFrame>> distHash = null;
            lock (_Lock)
            {
                distHash = ParseMediaControlFrames(frames, remoteSsrc, rtcpBuffer.Length);
            }
            foreach (string id in distHash.Keys)
            {
                List<MediaControlFrame> idFrames = distHash[id];

                Listener listener = null;
                bool found;
                lock (_Lock)
                {
                    // A listener removed since the lists were built is not found, and its frames
                    // are dropped.
                    found = _Listeners.TryGetValue(id, out listener);
                }
                if (found)
                {
                    listener.ProcessRtcp(new InboundRtcp() { Frames = idFrames.ToArray(), NetworkSystemTimestamp = networkSystemTimestamp });
                }
            }
            return true;
        }

        /// <summary>
        /// Stops the transport.
        /// </summary>
        /// <returns>True if successful.</returns>
        public bool Stop()
        {
            if (_Stopped)
            {
                return false;
            }

            // Setting the flag first makes new calls return early, so the work below runs on a
            // settled state.
            _Stopped = true;

            lock (_Lock)
            {
                _LastListener = null;
                _Listeners.Clear();
                _ListenerIdByMid.Clear();
                _ListenerIdBySsrc.Clear();
                _ListenerIdsByPt.Clear();
                _ListenerIdByRemoteSsrcViaPt.Clear();
                _RemoteSsrcByPt.Clear();
            }

            // Wait until ProcessRtcp completes.
            while (_ProcessingRtcp)
            {
                ManagedThread.Sleep(10);
            }
            ClearCachedRtcpBuffers();

            foreach (Context srtpContext in _SrtpContexts)
            {
                DestroySrtpContext(srtpContext);
            }

            // Setting IceTransport to null goes through its setter, which also detaches
            // ProcessIncomingData from the ICE transport.
            DtlsTransport = null;
            IceTransport = null;

            return true;
        }
    }
}
