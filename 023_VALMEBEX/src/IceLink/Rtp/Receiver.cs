/*
 * Takes in decrypted RTP packets for one remote stream, turns them into media frames and hands
 * them on to ReceiveFrame. ReceiveRtp decrypts with an SRTP context, finds the negotiated format
 * and builds a frame through CreateFrame. ProcessFrame then records receive statistics and sends
 * the frame down one of two paths. In legacy mode frames go through the NACK buffer, then FEC,
 * then the old jitter buffer. Otherwise the newer jitter buffer does the reordering and NACK
 * requests, and passes frames to FEC and then to delivery. Alongside this it builds RTCP report
 * blocks from counters shared under a lock, and rate-limits PLI, FIR and LRR keyframe requests.
 */
using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Fec;
using VALMEBEX.IceLink.Jitter;
using VALMEBEX.IceLink.Nack;
using VALMEBEX.IceLink.Srtp;
using ProtectionParameters = VALMEBEX.IceLink.Srtp.ProtectionParameters;
using Context = VALMEBEX.IceLink.Srtp.Context;

namespace VALMEBEX.IceLink.Rtp
{
	/// <summary>
	/// Receive side of one RTP stream, generic over the frame, buffer and format types so audio and
	/// video share one pipeline.
	/// </summary>
	internal class Receiver<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
		where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
	{
		public string Id { get; private set; }
		public StreamType Type { get; private set; }
		public NackConfig NackConfig { get; private set; }
		public RedFecConfig FecConfig { get; private set; }
		public JitterConfig JitterConfig { get; private set; }
		public bool Legacy { get; private set; }
		public long RemoteSynchronizationSource { get; private set; }
		public string RemoteRtpStreamId { get; private set; }
		public string RemoteRepairedRtpStreamId { get; private set; }
		public IParameters Parameters { get; private set; }
		public IFormatParameters<TFormat> FormatParameters { get; private set; }
		public IExtensionParameters ExtensionParameters { get; private set; }
		public ProtectionParameters LocalProtectionParameters { get; private set; }
		public ProtectionParameters RemoteProtectionParameters { get; private set; }

		private AtomicLong _OctetsReceivedRtp = new AtomicLong();
		private AtomicLong _PacketsReceivedRtp = new AtomicLong();
		private AtomicLong _OctetsReceivedRtcp = new AtomicLong();
		private AtomicLong _PacketsReceivedRtcp = new AtomicLong();
		private AtomicLong _NacksSent = new AtomicLong();
		private AtomicLong _PlisSent = new AtomicLong();
		private AtomicLong _FirsSent = new AtomicLong();
		private AtomicLong _LrrsSent = new AtomicLong();
		private AtomicLong _PacketsDiscarded = new AtomicLong();
		private AtomicLong _PacketsDuplicated = new AtomicLong();
		private AtomicLong _PacketsRepaired = new AtomicLong();

		/// <summary>
		/// Transport timestamp of the last PLI that CanSendPli allowed, or -1 before the first one.
		/// </summary>
		private long _LastPliSendSystemTimestamp = -1;
		private long _LastFirSendSystemTimestamp = -1;
		private long _LastLrrSendSystemTimestamp = -1;
		/// <summary>
		/// Request sequence number shared by FIR and LRR, so a new number from either resets the
		/// rate limit for both.
		/// </summary>
		private int _LastCcmSendSequenceNumber = -1;
		private int _InboundPacketsLostRtp = 0;
		/// <summary>
		/// Count of NACKs since the last rate log line; UpdateNackSenderStatistics resets it to
		/// zero after each report.
		/// </summary>
		private int _NacksSentSinceLastReport = -1;
		/// <summary>
		/// NACK rate is logged only after more than this many ticks (ten seconds) have passed since
		/// the last report.
		/// </summary>
		private int _NackRateReportDelayTicks = 10 * Constants.TicksPerSecond;
		private long _LastNackRateReportSystemTimestamp = -1;
		private int _NackRateWarning = 10;
		private int _NackRateCritical = 150;
		/// <summary>
		/// Extended and 16-bit sequence numbers of the next frame the legacy NACK buffer should
		/// release; -1 until the first frame sets them.
		/// </summary>
		private long _NextNackBufferSequenceNumber = -1;
		private int _NextNackBufferRtpSequenceNumber = -1;
		private object _ReceiveCountsLock = new object();
		/// <summary>
		/// Lowest and highest extended packet index seen; their span gives the expected packet
		/// count in GetReportBlock.
		/// </summary>
		private long _MinReceivedPacketIndex = -1;
		private long _MaxReceivedPacketIndex = -1;

		private int _CurrentPayloadType = -1;
		private int _CurrentClockRate = -1;
		/// <summary>
		/// RTP timestamp and NTP time in ticks from the first sender report; together they map
		/// frame timestamps onto system time.
		/// </summary>
		private long _ReferenceReceiveTimestamp = -1;
		private long _ReferenceReceiveNtpTimestampTicks = -1;
		/// <summary>
		/// Lowest RTP timestamp and arrival time seen, used as the common baseline for the transit
		/// values in the jitter estimate.
		/// </summary>
		private long _MinReceivedRtpTimestamp = -1;
		private long _MinReceivedSystemTimestamp = -1;
		private NetworkTimeProtocol _NetworkTimeProtocol = new NetworkTimeProtocol(0);
		private string _LogScope;
		private VALMEBEX.IceLink.Fec.Receiver _FecReceiver = null;
		private int _RedPayloadType;
		private int _UlpFecPayloadType;
		private LastSenderReportInfo _LastSenderReportInfo;
		/// <summary>
		/// Totals as of the previous report block, so each report can compute per-interval expected
		/// and received counts.
		/// </summary>
		private long _LastReceivedPacketCount = 0;
		private long _LastExpectedPacketCount = 0;
		/// <summary>
		/// Transit of the previous packet in RTP clock units, and the smoothed interarrival jitter,
		/// also in RTP clock units.
		/// </summary>
		private long _LastReceiveTransit = 0;
		private double _ReceiveJitter = 0;
		private Context _Context = null;
		private JitterEstimator _JitterEstimator;
		private InterFrameDelay _InterFrameDelay = null;
		private JitterBuffer<TFrame, TBuffer, TBufferCollection, TFormat> _JitterBuffer;
		private long _LastFinalTimestamp = -1;
		private MovingAverage _FrameDurationAverage = new MovingAverage(100);
		/// <summary>
		/// Number of RED packets that carried only FEC; recovered frames have their sequence
		/// numbers lowered by this count.
		/// </summary>
		private long _SoloFecCount = 0;

		/// <summary>
		/// Builds a frame from header, decrypted payload and format; while it is null,
		/// GenerateFrame returns no frame and every packet is dropped.
		/// </summary>
		public Function3<RtpPacketHeader, DataBuffer, TFormat, TFrame> CreateFrame;

		public Action1<TFrame> ReceiveFrame { get; set; }

		public Function1<MediaControlFrame[], int> SendControlFrames { get; set; }

		/// <summary>
		/// Test hook that may replace the raw packet buffer before decryption; returning null drops
		/// the packet.
		/// </summary>
		public Function1<DataBuffer, DataBuffer> TestReceivedRtpBuffer { get; set; }

		/// <summary>
		/// Stores the negotiated settings and builds the SRTP context from the local and remote
		/// keys and salts; the NACK buffer is created only for legacy mode with NACK enabled.
		/// </summary>
		public Receiver(StreamType type, long remoteSynchronizationSource, string remoteRtpStreamId, string remoteRepairedRtpStreamId, NackConfig nackConfig, RedFecConfig fecConfig, JitterConfig jitterConfig, bool legacy, IParameters parameters, IFormatParameters<TFormat> formatParameters, IExtensionParameters extensionParameters, ProtectionParameters localProtectionParameters, ProtectionParameters remoteProtectionParameters, Function1<int, TFrame[]> createFrameArray)
		{
			Type = type;
			NackConfig = nackConfig;
			FecConfig = fecConfig;
			JitterConfig = jitterConfig;
			Legacy = legacy;
			RemoteSynchronizationSource = remoteSynchronizationSource;
			RemoteRtpStreamId = remoteRtpStreamId;
			RemoteRepairedRtpStreamId = remoteRepairedRtpStreamId;
			Parameters = parameters;
			FormatParameters = formatParameters;
			ExtensionParameters = extensionParameters;
			LocalProtectionParameters = localProtectionParameters;
			RemoteProtectionParameters = remoteProtectionParameters;
			Id = Utility.GenerateId();

			if (Legacy && NackEnabled)
			{
				LegacyNackBuffer = new Nack.Buffer<TFrame, TBuffer, TBufferCollection, TFormat>(Type.ToString(), NackConfig.ReceiveBufferLength, createFrameArray);
			}

			// Log scope is the lowercase stream type plus the remote SSRC, shared with the jitter
			// estimator.
			_LogScope = string.Format("{0}-{1}", Type.ToString().ToLower(), remoteSynchronizationSource.ToString());
			_JitterEstimator = new JitterEstimator(_LogScope);

			_Context = new Context(localProtectionParameters.ProtectionProfileString, localProtectionParameters.Key, localProtectionParameters.Salt, remoteProtectionParameters.Key, remoteProtectionParameters.Salt)
			{
				RemoteSynchronizationSource = RemoteSynchronizationSource
			};
		}

		/// <summary>
		/// After this the context is null, so ReceiveRtp and FecReceiverCallback drop every further
		/// packet.
		/// </summary>
		public void Destroy()
		{
			if (_Context != null)
			{
				_Context.Destroy();
				_Context = null;
			}
		}

		public bool NackEnabled
		{
			get { return NackConfig != null && !NackConfig.DisableBuffering; }
		}

		public bool FecEnabled
		{
			get { return FecConfig != null && !FecConfig.Disabled; }
		}

		public bool JitterEnabled
		{
			get { return JitterConfig != null && !JitterConfig.DisableBuffering; }
		}

		public Jitter.Buffer<TFrame, TBuffer, TBufferCollection, TFormat> LegacyJitterBuffer { get; private set; }

		public Nack.Buffer<TFrame, TBuffer, TBufferCollection, TFormat> LegacyNackBuffer { get; private set; }

		public long OctetsReceivedRtp
		{
			get { return _OctetsReceivedRtp.Value; }
		}

		public long PacketsReceivedRtp
		{
			get { return _PacketsReceivedRtp.Value; }
		}

		public long OctetsReceivedRtcp
		{
			get { return _OctetsReceivedRtcp.Value; }
		}

		public long PacketsReceivedRtcp
		{
			get { return _PacketsReceivedRtcp.Value; }
		}

		public long NacksSent
		{
			get { return _NacksSent.Value; }
		}

		public long PlisSent
		{
			get { return _PlisSent.Value; }
		}

		public long FirsSent
		{
			get { return _FirsSent.Value; }
		}

		public long LrrsSent
		{
			get { return _LrrsSent.Value; }
		}

		/// <summary>
		/// Legacy mode counts discards itself; otherwise the jitter buffer's late count is used,
		/// which is 0 until the first packet creates that buffer.
		/// </summary>
		public long PacketsDiscarded
		{
			get
			{
				if (Legacy)
				{
					return _PacketsDiscarded.Value;
				}
				var jitterBuffer = _JitterBuffer;
				return jitterBuffer == null ? 0 : jitterBuffer.LateCount;
			}
		}

		public long PacketsDuplicated
		{
			get
			{
				if (Legacy)
				{
					return _PacketsDuplicated.Value;
				}
				var jitterBuffer = _JitterBuffer;
				return jitterBuffer == null ? 0 : jitterBuffer.DuplicateCount;
			}
		}

		public long PacketsRepaired
		{
			get { return _PacketsRepaired.Value; }
		}

		public int CurrentPayloadType
		{
			get { return _CurrentPayloadType; }
		}

		public int CurrentClockRate
		{
			get { return _CurrentClockRate; }
		}

		/// <summary>
		/// Converts the smoothed jitter from RTP clock units to whole milliseconds, rounding up;
		/// for example 160 units at 8000 Hz gives 20 ms. It is 0 until a packet has set the clock
		/// rate.
		/// </summary>
		public int CurrentJitter
		{
			get
			{
				var jitter = _ReceiveJitter;
				if (_CurrentClockRate == -1) { return 0; }
				else { return (int)MathAssistant.Ceil(jitter * Constants.MillisecondsPerSecond / _CurrentClockRate); }
			}
		}

		/// <summary>
		/// Snapshot of counters and current codec; PacketsLost is the cumulative value from the
		/// most recent GetReportBlock call, not a live count.
		/// </summary>
		public MediaReceiverStats GetStats()
		{
			var codecStats = GetCodecStats();

			var stats = new MediaReceiverStats
			{
				Id = Id,
				Timestamp = System.DateTime.UtcNow,
				SynchronizationSource = RemoteSynchronizationSource,
				RtpStreamId = RemoteRtpStreamId,
				RepairedRtpStreamId = RemoteRepairedRtpStreamId,
				Codec = codecStats,
				NackCount = _NacksSent.Value,
				PliCount = _PlisSent.Value,
				FirCount = _FirsSent.Value,
				LrrCount = _LrrsSent.Value,
				BytesReceived = _OctetsReceivedRtp.Value,
				PacketsReceived = _PacketsReceivedRtp.Value,
				PacketsLost = _InboundPacketsLostRtp,
				PacketsDiscarded = PacketsDiscarded,
				PacketsDuplicated = PacketsDuplicated,
				PacketsRepaired = PacketsRepaired,
				Jitter = CurrentJitter
			};
			return stats;
		}

		/// <summary>
		/// Returns null until a packet has been accepted, or if the current payload type is no
		/// longer a negotiated format.
		/// </summary>
		private CodecStats GetCodecStats()
		{
			int payloadType = _CurrentPayloadType;
			if (payloadType == -1)
			{
				return null;
			}

			var currentFormat = FormatParameters.GetNegotiatedFormat(payloadType);
			if (currentFormat == null)
			{
				return null;
			}

			CodecStats codecStats = new CodecStats
			{
				Id = Id,
				Timestamp = System.DateTime.UtcNow,
				Name = currentFormat.Name,
				ClockRate = currentFormat.ClockRate,
				Parameters = currentFormat.Parameters,
				PayloadType = payloadType,
				CodecType = CodecType.Decode
			};

			if (Type == StreamType.Audio)
			{
				var audioFormat = currentFormat as AudioFormat;
				if (audioFormat != null)
				{
					codecStats.ChannelCount = audioFormat.ChannelCount;
				}
			}
			return codecStats;
		}

		/// <summary>
		/// Entry point for each inbound RTP packet. It returns false when the packet is dropped
		/// (test hook, no context, failed decryption, unknown payload type or no frame built) and
		/// true once the frame has entered the pipeline.
		/// </summary>
		public bool ReceiveRtp(InboundRtp rtp, int roundTripTime)
		{
			// test hook
			var testReceivedRtpBuffer = TestReceivedRtpBuffer;
			if (testReceivedRtpBuffer != null)
			{
				rtp.Buffer = testReceivedRtpBuffer.Invoke(rtp.Buffer);
				if (rtp.Buffer == null)
				{
					return false;
				}
			}

			// Reads the field once so a concurrent Destroy cannot null it partway through this
			// call.
			var context = _Context;
			if (context == null)
			{
				_log.Warn(_LogScope, string.Format("Discarding inbound frame. Missing decryption context."));
				return false;
			}

			// Decryption yields both the header and the plaintext payload; a null pair means the
			// packet failed decryption.
			var pair = context.DecryptRtp(rtp.Buffer, rtp.Header);
			if (pair == null)
			{
				_log.Warn(_LogScope, string.Format("Discarding inbound frame. Decryption failed."));
				return false;
			}
			var header = pair.Header;
			if (header == null)
			{
				_log.Warn(_LogScope, string.Format("Discarding inbound frame. Header is empty."));
				return false;
			}

			var payload = pair.Payload;
			if (payload == null)
			{
				_log.Warn(_LogScope, string.Format("Discarding inbound frame. Payload is empty."));
				return false;
			}

			var format = FormatParameters.GetNegotiatedFormat(header.PayloadType);
			if (format == null)
			{
				_log.Warn(_LogScope, string.Format("Discarding inbound frame. Unrecognized payload type {0}.", header.PayloadType.ToString()));
				return false;
			}

			var frame = GenerateFrame(header, payload, format, context);
			if (frame == null)
			{
				return false;
			}

			// Payload type and clock rate are only updated for packets that produced a frame, so
			// stats and the buffers created later use the last good format.
			_CurrentPayloadType = header.PayloadType;
			_CurrentClockRate = format.ClockRate;

			frame.NetworkSystemTimestamp = rtp.NetworkSystemTimestamp;
			frame.TransportSystemTimestamp = rtp.TransportSystemTimestamp;

			ProcessFrame(frame, roundTripTime);
			return true;
		}

		/// <summary>
		/// When set, the next legacy NACK step releases every buffered slot up to the current frame
		/// and then clears this flag.
		/// </summary>
		internal bool FlushBuffer { get; set; }

		/// <summary>
		/// Attaches a system timestamp once a sender report has set the reference, records
		/// statistics, then picks the legacy or the jitter-buffer path.
		/// </summary>
		private void ProcessFrame(TFrame frame, int roundTripTime)
		{
			long frameDuration;
			// Maps the frame's RTP time to NTP ticks. For example, at 90000 Hz a frame 180000
			// units after the reference gets the reference time plus two seconds in ticks.
			if (_ReferenceReceiveNtpTimestampTicks != -1)
			{
				frameDuration = (frame.Timestamp - _ReferenceReceiveTimestamp) * Constants.TicksPerSecond / _CurrentClockRate;
				frame.SystemTimestamp = _ReferenceReceiveNtpTimestampTicks + frameDuration;
			}

			var rtpPacketHeader = frame.Buffer.RtpHeader;
			// Packet size for the byte counter is the computed header length plus the payload
			// length.
			var rtpPacketSize = rtpPacketHeader.CalculateHeaderLength() + frame.Buffer.DataBuffer.Length;
			UpdateRtpReceiverStatistics(rtpPacketHeader, frame.Buffer.SequenceNumber, _CurrentClockRate, rtpPacketSize, frame.NetworkSystemTimestamp);

			if (Legacy)
			{
				ProcessLegacyNack(frame, roundTripTime);
			}
			else
			{
				ProcessJitter(frame, roundTripTime);
			}
		}

		/// <summary>
		/// Legacy reordering. The buffer's retransmission timeout follows the round-trip time.
		/// Large gaps or a flush request release pending slots. The frame is then written, and the
		/// loop after the write reads frames in order until the buffer has nothing ready; that loop
		/// may also emit NACKs through the callbacks.
		/// </summary>
		private void ProcessLegacyNack(TFrame frame, int roundTripTime)
		{
			if (LegacyNackBuffer != null)
			{
				LegacyNackBuffer.RetransmissionTimeout = roundTripTime;
			}

			if (!NackEnabled)
			{
				// nack buffering is disabled, so skip straight to fec processing
				ProcessFec(frame);
				return;
			}

			// The first frame seen sets the release position.
			if (_NextNackBufferSequenceNumber == -1)
			{
				_NextNackBufferSequenceNumber = frame.Buffer.SequenceNumber;
				_NextNackBufferRtpSequenceNumber = frame.Buffer.RtpSequenceNumber;
			}

			// If the new frame is more than a whole buffer length ahead of the release position,
			// or a flush was requested, each slot from the release position up to this frame is
			// read. This pass uses no NACK callback and passes -1 for the frame timestamp. The
			// release position then jumps to this frame.
			if (frame.Buffer.SequenceNumber - _NextNackBufferSequenceNumber > LegacyNackBuffer.Length || FlushBuffer)
			{
				FlushBuffer = false;
				long sequenceNumber = _NextNackBufferSequenceNumber;
				int rtpSequenceNumber = _NextNackBufferRtpSequenceNumber;
				while (rtpSequenceNumber < frame.Buffer.RtpSequenceNumber)
				{
					LegacyNackBuffer.Read(sequenceNumber, rtpSequenceNumber, -1, frame.TransportSystemTimestamp, ProcessFec, null);

					++rtpSequenceNumber;
					++sequenceNumber;
				}
				_NextNackBufferSequenceNumber = frame.Buffer.SequenceNumber;
				_NextNackBufferRtpSequenceNumber = frame.Buffer.RtpSequenceNumber;
			}

			// A negative result means the frame was rejected: -1 counts as a duplicate, any other
			// negative value as late.
			var result = LegacyNackBuffer.Write(frame);
			if (result < 0)
			{
				if (result == -1)
				{
					_PacketsDuplicated.Increment();
					if (_log.IsVerboseEnabled)
					{
						_log.Verbose(_LogScope, string.Format("NACK buffer is discarding duplicate packet for stream."));
					}
				}
				else
				{
					_PacketsDiscarded.Increment();
					if (_log.IsDebugEnabled)
					{
						_log.Debug(_LogScope, string.Format("NACK buffer is discarding late packet for stream."));
					}
				}
			}

			while (LegacyNackBuffer.Read(_NextNackBufferSequenceNumber, _NextNackBufferRtpSequenceNumber, frame.Timestamp, frame.TransportSystemTimestamp, LegacyNackBufferReadFrameCallback, LegacyNackBufferReadNackCallback));
		}

		/// <summary>
		/// Advances the release position past the frame just read; the 16-bit number wraps at
		/// 65536, so 65535 is followed by 0. A clone goes on to FEC.
		/// </summary>
		private void LegacyNackBufferReadFrameCallback(TFrame frame)
		{
			_NextNackBufferSequenceNumber = frame.Buffer.SequenceNumber + 1;
			_NextNackBufferRtpSequenceNumber = (frame.Buffer.RtpSequenceNumber + 1) % _RtpSequenceNumberRange;
			ProcessFec(frame.Clone());
		}

		/// <summary>
		/// Sends one NACK for the remote SSRC. The count goes up only when the send callback
		/// reports success.
		/// </summary>
		private void LegacyNackBufferReadNackCallback(GenericNack nack)
		{
			var controlFrame = new GenericNackControlFrame(nack)
			{
				MediaSourceSynchronizationSource = RemoteSynchronizationSource
			};
			var sendControlFrames = SendControlFrames;
			if (sendControlFrames != null && sendControlFrames(new MediaControlFrame[] { controlFrame }) == MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess)
			{
				UpdateNackSenderStatistics();
			}
		}

		/// <summary>
		/// Last legacy stage. It holds frames in the old jitter buffer, or passes them straight on
		/// when jitter buffering is disabled.
		/// </summary>
		private void ProcessLegacyJitter(TFrame frame)
		{
			if (!JitterEnabled)
			{
				// jitter buffering is disabled, so skip straight to finalizing
				ProcessFinal(frame);
				return;
			}

			// Created lazily because it needs the clock rate, which is only known after the first
			// packet.
			if (LegacyJitterBuffer == null)
			{
				LegacyJitterBuffer = new Jitter.Buffer<TFrame, TBuffer, TBufferCollection, TFormat>(_CurrentClockRate, ProcessFinal)
				{
					Length = JitterConfig.BufferLength
				};
			}

			// A failed push means the frame arrived too late for the buffer and is counted as
			// discarded.
			if (!LegacyJitterBuffer.Push(frame))
			{
				_PacketsDiscarded.Increment();
				if (_log.IsDebugEnabled)
				{
					_log.Debug(_LogScope, string.Format("Jitter buffer is discarding late packet for stream."));
				}
			}
		}

		/// <summary>
		/// Non-legacy path. It feeds delay samples to the jitter estimator, pushes the frame into
		/// the jitter buffer, and turns the missing indexes it reports into grouped generic NACKs.
		/// </summary>
		private void ProcessJitter(TFrame frame, int roundTripTime)
		{
			if (_InterFrameDelay == null)
			{
				_InterFrameDelay = new InterFrameDelay(_CurrentClockRate);
			}

			// Created on the first frame with the clock rate then current. It releases frames to
			// ProcessFec, and its starting frame duration depends on stream type and whether NACK
			// is enabled.
			if (_JitterBuffer == null)
			{
				_JitterBuffer = new JitterBuffer<TFrame, TBuffer, TBufferCollection, TFormat>(_CurrentClockRate, ProcessFec)
				{
					NackEnabled = NackEnabled
				};

				switch (Type)
				{
					case StreamType.Audio:
						_JitterBuffer.AverageFrameDurationMillis = 20;
						break;
					case StreamType.Video:
						if (NackEnabled)
						{
							_JitterBuffer.AverageFrameDurationMillis = 1000;
						}
						else
						{
							_JitterBuffer.AverageFrameDurationMillis = 200;
						}
						break;
				}
			}

			switch (Type)
			{
				case StreamType.Audio:
					_JitterEstimator.UpdateEstimate(_InterFrameDelay.CalculateDelayMillis(frame.Timestamp, frame.TransportSystemTimestamp), frame.Buffer.DataBuffer.Length);
					_JitterBuffer.JitterEstimateMillis = _JitterEstimator.JitterEstimate;
					break;
				case StreamType.Video:
					// Video updates the estimate only on marker packets, which end a frame, using
					// a fixed size of 500 instead of the packet length.
					if (frame.Buffer.RtpHeader.Marker == true)
					{
						_JitterEstimator.UpdateEstimate(_InterFrameDelay.CalculateDelayMillis(frame.Timestamp, frame.TransportSystemTimestamp), 500);
						_JitterBuffer.JitterEstimateMillis = _JitterEstimator.JitterEstimate;
					}

					// Without NACK, the video frame duration measured in ProcessFinal replaces the
					// starting value once the average is positive.
					if (!NackEnabled)
					{
						int average = _FrameDurationAverage.Average;
						if (average > 0)
						{
							_JitterBuffer.AverageFrameDurationMillis = average;
						}
					}
					break;
			}

			_JitterBuffer.RoundTripTimeMillis = roundTripTime;
			var missingPacketIndexes = _JitterBuffer.Push(frame, frame.TransportSystemTimestamp);
			if (missingPacketIndexes != null && missingPacketIndexes.Length > 0)
			{
				var sendControlFrames = SendControlFrames;
				if (sendControlFrames != null)
				{
					// Groups missing indexes into NACK entries: a packet ID plus flags for up to
					// 16 following packets. For example, missing 100, 101, 105 and 120 give ID 100
					// with offsets 1 and 5 set, then ID 120, because 120 is more than 16 past 100.
					GenericNack currentNack = null;
					long lastNackPacketIndex = 0;
					var nacks = new List<GenericNack>();
					foreach (var missingPacketIndex in missingPacketIndexes)
					{
						if (currentNack == null)
						{
							nacks.Add(currentNack = new GenericNack());
							currentNack.PacketId = (int)(missingPacketIndex % _RtpSequenceNumberRange);
							lastNackPacketIndex = missingPacketIndex;
						}
						else
						{
							long delta = missingPacketIndex - lastNackPacketIndex;
							// The delta is measured from the entry's packet ID, not from the
							// previous missing index, so it fits the 16-packet range.
							if (delta > 16)
							{
								nacks.Add(currentNack = new GenericNack());
								currentNack.PacketId = (int)(missingPacketIndex % _RtpSequenceNumberRange);
								lastNackPacketIndex = missingPacketIndex;
							}
							else
							{
								currentNack.SetLostPacketIdPlus((int)delta, true);
							}
						}
					}

					var controlFrame = new GenericNackControlFrame(nacks.ToArray())
					{
						MediaSourceSynchronizationSource = RemoteSynchronizationSource
					};
					// All entries go in one control frame, and a successful send counts as one
					// NACK in the statistics.
					if (sendControlFrames(new MediaControlFrame[] { controlFrame }) == MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess)
					{
						UpdateNackSenderStatistics();
					}
				}
			}
		}

		/// <summary>
		/// FEC stage. RED packets go to the FEC receiver, which hands back media frames through
		/// FecReceiverCallback; any other packet goes straight to the next stage.
		/// </summary>
		private void ProcessFec(TFrame frame)
		{
			if (!FecEnabled)
			{
				// fec is disabled, so skip straight to finalizing
				if (Legacy)
				{
					ProcessLegacyJitter(frame);
				}
				else
				{
					ProcessFinal(frame);
				}
				return;
			}

			// Created lazily, and the RED and ULPFEC payload types are looked up in the same step;
			// this check runs only when FEC is enabled.
			if (_FecReceiver == null)
			{
				_FecReceiver = new VALMEBEX.IceLink.Fec.Receiver(FecReceiverCallback);
				_RedPayloadType = FormatParameters.GetNegotiatedPayloadType(FormatParameters.RedFormat);
				_UlpFecPayloadType = FormatParameters.GetNegotiatedPayloadType(FormatParameters.UlpFecFormat);
			}

			if (frame.Buffer.RtpHeader.PayloadType == _RedPayloadType)
			{
				var header = frame.Buffer.RtpHeader;
				var headerLength = header.CalculateHeaderLength();
				var payload = frame.Buffer.DataBuffer;
				// Rebuilds a full RTP packet from the header and the decrypted payload, because
				// the FEC receiver works on raw packet bytes.
				var packetData = DataBuffer.Allocate(headerLength + payload.Length);
				header.WriteTo(packetData, 0);
				packetData.Write(payload, headerLength);

				if (!_FecReceiver.AddReceivedRedPacket(headerLength, header.SequenceNumber, packetData.Data, packetData.Length, _UlpFecPayloadType))
				{
					_log.Warn("Could not process RED packet.");
					return;
				}

				// Counts RED packets that carried only FEC; FecReceiverCallback uses this count to
				// renumber frames.
				if (_FecReceiver.LastPacketReceivedSoloFec)
				{
					_SoloFecCount++;
				}

				if (!_FecReceiver.ProcessReceivedFec())
				{
					_log.Warn("Could not process FEC packet.");
					return;
				}
			}
			else
			{
				if (Legacy)
				{
					ProcessLegacyJitter(frame);
				}
				else
				{
					ProcessFinal(frame);
				}
			}
		}

		/// <summary>
		/// Called by the FEC receiver for each media packet it unwraps or recovers. The raw packet
		/// is parsed again into a frame, and then goes to jitter (legacy) or delivery.
		/// </summary>
		private void FecReceiverCallback(VALMEBEX.IceLink.Fec.RawPacket raw, bool recovered)
		{
			var context = _Context;
			if (context == null)
			{
				return;
			}

			var packet = DataBuffer.Wrap(raw.Data, 0, raw.Length);
			var rtpHeader = RtpPacketHeader.ReadFrom(packet);
			var format = FormatParameters.GetNegotiatedFormat(rtpHeader.PayloadType);
			if (format == null)
			{
				return;
			}

			// The header length from the parsed header marks where the payload starts in the raw
			// packet.
			var frame = GenerateFrame(rtpHeader, packet.Subset(rtpHeader.CalculateHeaderLength()), format, context);
			if (frame == null)
			{
				return;
			}

			if (recovered)
			{
				_PacketsRepaired.Increment();
			}

			// Lowers the extended sequence number by the count of FEC-only packets seen so far. It
			// then derives the 16-bit number from it and writes both back into the buffer and its
			// header.
			frame.SequenceNumber -= _SoloFecCount;
			frame.RtpSequenceNumber = (int)(frame.SequenceNumber % _RtpSequenceNumberRange);
			frame.Buffer.SequenceNumber = frame.SequenceNumber;
			frame.Buffer.RtpHeader.SequenceNumber = frame.RtpSequenceNumber;

			if (Legacy)
			{
				ProcessLegacyJitter(frame);
			}
			else
			{
				ProcessFinal(frame);
			}
		}

		/// <summary>
		/// Delivers the frame. For video, it also records the time gap between distinct timestamps
		/// in a moving average of the last 100 values, which ProcessJitter uses as the frame
		/// duration.
		/// </summary>
		private void ProcessFinal(TFrame frame)
		{
			var receiveFrame = ReceiveFrame;
			if (receiveFrame != null)
			{
				receiveFrame(frame);
			}

			if (Type == StreamType.Video && frame.Timestamp != _LastFinalTimestamp)
			{
				if (_LastFinalTimestamp != -1)
				{
					_FrameDurationAverage.Add(SoundUtility.CalculateDurationFromTimestampDelta(((int)(frame.Timestamp - _LastFinalTimestamp)), _CurrentClockRate));
				}
				_LastFinalTimestamp = frame.Timestamp;
			}
		}

		/// <summary>
		/// Updates counters and the interarrival jitter under the same lock that GetReportBlock
		/// uses. Transit is arrival time in RTP clock units minus RTP timestamp, both taken from
		/// the minimum baseline.
		/// </summary>
		private void UpdateRtpReceiverStatistics(RtpPacketHeader header, long sequenceNumber, int clockRate, int packetLength, long networkSystemTimestamp)
		{
			lock (_ReceiveCountsLock)
			{
				// The first packet sets both minimum and maximum index and the timing baseline.
				if (_MinReceivedSystemTimestamp == -1)
				{
					_MinReceivedRtpTimestamp = header.Timestamp;
					_MinReceivedSystemTimestamp = networkSystemTimestamp;
					_MinReceivedPacketIndex = sequenceNumber;
					_MaxReceivedPacketIndex = sequenceNumber;
				}

				_MinReceivedRtpTimestamp = MathAssistant.Min(header.Timestamp, _MinReceivedRtpTimestamp);
				_MinReceivedSystemTimestamp = MathAssistant.Min(networkSystemTimestamp, _MinReceivedSystemTimestamp);
				_MinReceivedPacketIndex = MathAssistant.Min(sequenceNumber, _MinReceivedPacketIndex);
				_MaxReceivedPacketIndex = MathAssistant.Max(sequenceNumber, _MaxReceivedPacketIndex);

				_OctetsReceivedRtp.Add(packetLength);
				_PacketsReceivedRtp.Increment();

				// Example at 8000 Hz: a packet arriving 0.5 s after the baseline is 4000 units in;
				// if its RTP timestamp is 3840 above the minimum, its transit is 160.
				long transit = ((networkSystemTimestamp - _MinReceivedSystemTimestamp) * clockRate / Constants.TicksPerSecond) + _MinReceivedRtpTimestamp - header.Timestamp;
				long d = transit - _LastReceiveTransit;
				_LastReceiveTransit = transit;
				if (d < 0)
				{
					d = -d;
				}
				// Moves the jitter 1/16 of the way toward the absolute transit change, as in the
				// RTP interarrival jitter formula.
				_ReceiveJitter += (d - _ReceiveJitter) / 16.0;
			}
		}

		public void UpdateRtcpReceiverStatistics(int packetLength)
		{
			_OctetsReceivedRtcp.Add(packetLength);
			_PacketsReceivedRtcp.Increment();
		}

		/// <summary>
		/// Allows a PLI if none has been sent, or if at least the keyframe interval has passed. A
		/// true result is recorded and counted as sent, so callers should only ask when about to
		/// send.
		/// </summary>
		public bool CanSendPli(long keyFrameIntervalTicks, long transportSystemTimestamp)
		{
			if (_LastPliSendSystemTimestamp == -1 || transportSystemTimestamp - _LastPliSendSystemTimestamp >= keyFrameIntervalTicks)
			{
				_LastPliSendSystemTimestamp = transportSystemTimestamp;
				_PlisSent.Increment();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Allows a FIR for a new request number at once. A repeat of the same number is allowed
		/// only after the keyframe interval. The very first FIR is always allowed.
		/// </summary>
		public bool CanSendFir(long keyFrameIntervalTicks, long transportSystemTimestamp, int sequenceNumber)
		{
			int sequenceNumberDelta = 1;
			if (_LastCcmSendSequenceNumber != -1)
			{
				sequenceNumberDelta = CcmUtility.GetSequenceNumberDelta(sequenceNumber, _LastCcmSendSequenceNumber);
			}

			if (_LastFirSendSystemTimestamp == -1 || sequenceNumberDelta > 0 || (sequenceNumberDelta == 0 && transportSystemTimestamp - _LastFirSendSystemTimestamp >= keyFrameIntervalTicks))
			{
				_LastFirSendSystemTimestamp = transportSystemTimestamp;
				_LastCcmSendSequenceNumber = sequenceNumber;
				_FirsSent.Increment();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Same rule as CanSendFir, but with its own timestamp and counter, and it shares the last
		/// request number with FIR.
		/// </summary>
		public bool CanSendLrr(long keyFrameIntervalTicks, long transportSystemTimestamp, int sequenceNumber)
		{
			int sequenceNumberDelta = 1;
			if (_LastCcmSendSequenceNumber != -1)
			{
				sequenceNumberDelta = CcmUtility.GetSequenceNumberDelta(sequenceNumber, _LastCcmSendSequenceNumber);
			}

			if (_LastLrrSendSystemTimestamp == -1 || sequenceNumberDelta > 0 || (sequenceNumberDelta == 0 && transportSystemTimestamp - _LastLrrSendSystemTimestamp >= keyFrameIntervalTicks))
			{
				_LastLrrSendSystemTimestamp = transportSystemTimestamp;
				_LastCcmSendSequenceNumber = sequenceNumber;
				_LrrsSent.Increment();
				return true;
			}
			return false;
		}

		/// <summary>
		/// Builds an RTCP report block for the remote SSRC. It returns null until a packet has been
		/// received. Calling it moves the per-interval baseline, so each call reports loss since
		/// the previous call.
		/// </summary>
		public ReportBlock GetReportBlock(long transportSystemTimestamp)
		{
			if (_MaxReceivedPacketIndex == -1)
			{
				return null;
			}

			var reportBlock = new ReportBlock();
			reportBlock.SynchronizationSource = RemoteSynchronizationSource;

			var lastSenderReportInfo = _LastSenderReportInfo;

			long highestReceivedPacketIndex;
			long lowestReceivedPacketIndex;
			long expectedPacketCount;
			long receivedPacketCount;
			long packetsExpected;
			long packetsReceived;
			long receiveJitter;
			// Reads and updates the interval counts under the lock, so a packet being counted at
			// the same time cannot split the snapshot.
			lock (_ReceiveCountsLock)
			{
				highestReceivedPacketIndex = _MaxReceivedPacketIndex;
				lowestReceivedPacketIndex = _MinReceivedPacketIndex;
				expectedPacketCount = highestReceivedPacketIndex - lowestReceivedPacketIndex + 1;
				receivedPacketCount = _PacketsReceivedRtp.Value;
				packetsExpected = expectedPacketCount - _LastExpectedPacketCount;
				_LastExpectedPacketCount = expectedPacketCount;
				packetsReceived = receivedPacketCount - _LastReceivedPacketCount;
				_LastReceivedPacketCount = receivedPacketCount;
				receiveJitter = (long)_ReceiveJitter;
			}

			// Fraction lost is the interval loss scaled to 1/256; for example 5 lost of 100
			// expected gives 1280 / 100 = 12. Duplicates can make loss negative, and then the
			// fraction is left unset.
			int packetsLost = (int)(packetsExpected - packetsReceived);
			if (packetsExpected != 0 && packetsLost > 0)
			{
				reportBlock.FractionLost = (short)((packetsLost << 8) / packetsExpected);
			}

			// Cumulative loss is the full index span minus all packets received. It is also kept
			// for GetStats.
			reportBlock.CumulativeNumberOfPacketsLost = (int)(expectedPacketCount - receivedPacketCount);
			_InboundPacketsLostRtp = reportBlock.CumulativeNumberOfPacketsLost;
			reportBlock.ExtendedHighestSequenceNumberReceived = highestReceivedPacketIndex;
			reportBlock.InterarrivalJitter = receiveJitter;

			if (lastSenderReportInfo == null)
			{
				reportBlock.LastSenderReportTimestamp = 0;
				reportBlock.DelaySinceLastSenderReport = 0;
			}
			else
			{
				// report block is 32bits
				reportBlock.LastSenderReportTimestamp = Binary.FromBytes32(Binary.ToBytes64(lastSenderReportInfo.NtpTimestamp, false), 2, false);
				// Delay since the last sender report, in units of 1/65536 second, never negative;
				// for example a quarter second gives 16384.
				reportBlock.DelaySinceLastSenderReport = (MathAssistant.Max(0, transportSystemTimestamp - lastSenderReportInfo.TransportSystemTimestamp) * 65536) / Constants.TicksPerSecond;
			}

			return reportBlock;
		}

		/// <summary>
		/// Keeps the latest sender report for the LSR and DLSR fields. Only the first report sets
		/// the RTP-to-NTP reference used by ProcessFrame.
		/// </summary>
		public void ProcessSRControlFrame(SRControlFrame controlFrame, long transportSystemTimestamp)
		{
			_LastSenderReportInfo = new LastSenderReportInfo()
			{
				NtpTimestamp = controlFrame.NtpTimestamp,
				TransportSystemTimestamp = transportSystemTimestamp
			};

			if (_ReferenceReceiveNtpTimestampTicks == -1)
			{
				_ReferenceReceiveTimestamp = controlFrame.RtpTimestamp;
				_ReferenceReceiveNtpTimestampTicks = _NetworkTimeProtocol.NtpToTicks(controlFrame.NtpTimestamp);
			}
		}

		/// <summary>
		/// Counts a sent NACK. Once more than the report delay has passed, it logs the NACK rate
		/// per second against the warning and critical thresholds; for example 300 NACKs over 12 s
		/// is 25 per second, which is a warning.
		/// </summary>
		private void UpdateNackSenderStatistics()
		{
			_NacksSent.Increment();
			_NacksSentSinceLastReport++;

			var now = ManagedStopwatch.GetTimestamp();
			if (_LastNackRateReportSystemTimestamp == -1)
			{
				_LastNackRateReportSystemTimestamp = now;
			}

			var elapsed = now - _LastNackRateReportSystemTimestamp;

			if (elapsed > _NackRateReportDelayTicks)
			{
				long elapsedMs = elapsed / Constants.TicksPerMillisecond;
				long nackRate = (_NacksSentSinceLastReport * Constants.TicksPerSecond) / elapsed;
				if (nackRate > _NackRateCritical)
				{
					_log.Warn(_LogScope, string.Format("Critical network condition detected! Sent {0} generic NACKs per second in the last {1}ms, exceeding critical threshold of {2}.", nackRate.ToString(), elapsedMs.ToString(), _NackRateCritical.ToString()));
				}
				else if (nackRate > _NackRateWarning)
				{
					_log.Warn(_LogScope, string.Format("Poor network condition detected! Sent {0} generic NACKs per second in the last {1}ms, exceeding warning threshold of {2}.", nackRate.ToString(), elapsedMs.ToString(), _NackRateWarning.ToString()));
				}
				else
				{
					_log.Debug(_LogScope, string.Format("Sent {0} generic NACKs per second in the last {1}ms.", nackRate.ToString(), elapsedMs.ToString()));
				}

				_NacksSentSinceLastReport = 0;
				_LastNackRateReportSystemTimestamp = now;
			}
		}

		/// <summary>
		/// Builds a frame and fills in the RTP timestamp, an extended timestamp, the 16-bit and
		/// extended sequence numbers, the SSRC and CSRCs, and values from the header extensions. It
		/// returns default when CreateFrame is not set.
		/// </summary>
		private TFrame GenerateFrame(RtpPacketHeader header, DataBuffer payload, TFormat format, Context context)
		{
			var createFrame = CreateFrame;
			if (createFrame == null)
			{
				return default(TFrame);
			}
			format = format.Clone();
			format.IsEncrypted = false;
			var frame = createFrame(header, payload, format);
			frame.RtpTimestamp = header.Timestamp;
			frame.Timestamp = GetMediaFrameTimestamp(header.Timestamp);
			frame.RtpSequenceNumber = header.SequenceNumber;
			// The extended packet index comes from the SRTP context, which tracks sequence-number
			// rollover.
			frame.SequenceNumber = context.GetRtpDecryptionPacketIndex(header.SequenceNumber);
			frame.Buffer.SequenceNumber = frame.SequenceNumber;
			frame.SynchronizationSource = header.SynchronizationSource;
			frame.ContributingSources = header.ContributingSources;

			var rawHeaderExtension = header.HeaderExtension as RawHeaderExtension;
			var rtpHeaderExtensionRegistry = ExtensionParameters.RtpHeaderExtensionRegistry;
			// Header extensions are parsed only when some extensions were negotiated. The first
			// RID or repaired RID seen is adopted and reported to the parameters, with null for
			// the other one.
			if (rawHeaderExtension != null && rtpHeaderExtensionRegistry != null && rtpHeaderExtensionRegistry.NumberOfNegotiatedExtensions > 0)
			{
				var headerExtension = HeaderExtension.ParseRawHeaderExtension(rawHeaderExtension, rtpHeaderExtensionRegistry);
				if (headerExtension != null)
				{
					var headerSdesMid = headerExtension.SdesMid;
					if (headerSdesMid != null)
					{
						frame.Mid = headerSdesMid.Identifier;
					}

					var headerSdesRtpStreamId = headerExtension.SdesRtpStreamId;
					if (headerSdesRtpStreamId != null)
					{
						frame.RtpStreamId = headerSdesRtpStreamId.Text;

						if (RemoteRtpStreamId == null)
						{
							RemoteRtpStreamId = frame.RtpStreamId;
							Parameters.UpdateRemoteSynchronizationSource(RemoteSynchronizationSource, RemoteRtpStreamId, null);
						}
					}

					var headerSdesRepairedRtpStreamId = headerExtension.SdesRepairedRtpStreamId;
					if (headerSdesRepairedRtpStreamId != null)
					{
						frame.RepairedRtpStreamId = headerSdesRepairedRtpStreamId.Text;

						if (RemoteRepairedRtpStreamId == null)
						{
							RemoteRepairedRtpStreamId = frame.RepairedRtpStreamId;
							Parameters.UpdateRemoteSynchronizationSource(RemoteSynchronizationSource, null, RemoteRepairedRtpStreamId);
						}
					}
				}
			}

			return frame;
		}

		/// <summary>
		/// The 16-bit RTP sequence number wraps at this value.
		/// </summary>
		private const int _RtpSequenceNumberRange = 65536;
		private long TimestampRolloverCounter = 0;

		private long HighestTimestamp = -1;

		/// <summary>
		/// Extends the 32-bit RTP timestamp with a rollover counter. For example, with the highest
		/// at 4294967000, a timestamp of 100 counts as a wrap: the counter becomes 1 and the result
		/// is 4294967396. If 4294966900 then arrives, it is treated as part of the previous cycle
		/// and stays 4294966900.
		/// </summary>
		private long GetMediaFrameTimestamp(long timestamp)
		{
			if (HighestTimestamp == -1)
			{
				HighestTimestamp = timestamp;
				return timestamp;
			}

			long timestampRolloverCounter;
			// When the highest value is in the lower half of the range, a timestamp more than half
			// the range above it belongs to the previous cycle. It uses the counter minus one and
			// changes no state.
			if (HighestTimestamp < 2147483648)
			{
				if (timestamp - HighestTimestamp > 2147483648)
				{
					timestampRolloverCounter = (TimestampRolloverCounter - 1) % 4294967296;
				}
				else
				{
					timestampRolloverCounter = TimestampRolloverCounter;
					HighestTimestamp = MathAssistant.Max(HighestTimestamp, timestamp);
				}
			}
			else if (HighestTimestamp - 2147483648 > timestamp)
			{
				// The highest value is in the upper half and the new timestamp is more than half
				// the range below it, so the timestamp has wrapped: the counter goes up and the
				// highest resets to the new value.
				timestampRolloverCounter = (TimestampRolloverCounter + 1) % 4294967296;
				HighestTimestamp = timestamp;
				TimestampRolloverCounter = timestampRolloverCounter;
			}
			else
			{
				timestampRolloverCounter = TimestampRolloverCounter;
				HighestTimestamp = MathAssistant.Max(HighestTimestamp, timestamp);
			}

			// The extended value is the counter times 2^32 plus the raw timestamp.
			return (4294967296 * timestampRolloverCounter) + timestamp;
		}

		private static ILog _log = Log.GetLogger(typeof(Receiver<,,,,>));
	}
}
