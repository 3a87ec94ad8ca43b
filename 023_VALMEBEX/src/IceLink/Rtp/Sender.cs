/*
 * Turns outgoing media frames into SRTP packets for one local synchronization source and handles
 * the RTCP work that goes with them. SendFrame first runs PrepareBufferForSend, which fills each
 * RTP header with sequence number, timestamp, SSRC, payload type and header extensions. The frame
 * then goes either to DoSendFrame, which encrypts and sends it, or, while loss reports have
 * switched FEC on, to DoSendFrameWithFec, which wraps each packet in RED and adds ULPFEC packets.
 * Sent frames are kept in a send buffer so that generic NACKs can trigger re-encryption and
 * resending. On the control side it encrypts RTCP, builds sender reports from a captured timing
 * reference, rate-limits PLI, FIR and LRR requests, and reads report blocks for round trip time
 * and FEC switching. Sequence counters, the timing reference and the shared encryption context are
 * state held across calls, and Destroy clears the context so later sends fail.
 */
using System;
using System.Collections.Generic;
using System.Text;
using VALMEBEX.IceLink.Fec;
using VALMEBEX.IceLink.Diagnostics;
using VALMEBEX.IceLink.Rtcp;
using VALMEBEX.IceLink.Srtp;
using Context = VALMEBEX.IceLink.Srtp.Context;
using ProtectionParameters = VALMEBEX.IceLink.Srtp.ProtectionParameters;

namespace VALMEBEX.IceLink.Rtp
{
    /// <summary>
    /// Outgoing side of one RTP stream for a single local SSRC, generic over the media frame,
    /// buffer and format types so audio and video share one implementation.
    /// </summary>
    internal class Sender<TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>
    where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
    where TBuffer : MediaBuffer<TFormat, TBuffer>
    where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
    where TFormat : MediaFormat<TFormat>
    where TFormatCollection : MediaFormatCollection<TFormat, TFormatCollection>
    {
        #region Constructors

		/// <summary>
		/// Stores the negotiated configuration and builds the SRTP context at once from both sides'
		/// keys and salts, so localProtectionParameters and remoteProtectionParameters must not be
		/// null. The send buffer is created only when NACK buffering is enabled.
		/// </summary>
		public Sender(StreamType type, long localSynchronizationSource, string localRtpStreamId, string localRepairedRtpStreamId, NackConfig nackConfig, RedFecConfig fecConfig, IParameters parameters, IFormatParameters<TFormat> formatParameters, IExtensionParameters extensionParameters, ProtectionParameters localProtectionParameters, ProtectionParameters remoteProtectionParameters, Transport rtpTransport, Transport rtcpTransport)
        {
            RtpTransport = rtpTransport;
			RtcpTransport = rtcpTransport;

			Type = type;
            LocalSynchronizationSource = localSynchronizationSource;
            LocalRtpStreamId = localRtpStreamId;
			LocalRepairedRtpStreamId = localRepairedRtpStreamId;
            NackConfig = nackConfig;
			FecConfig = fecConfig;
            Parameters = parameters;
            FormatParameters = formatParameters;
            ExtensionParameters = extensionParameters;
            LocalProtectionParameters = localProtectionParameters;
            RemoteProtectionParameters = remoteProtectionParameters;

            Id = Utility.GenerateId();
            // The SDES stream-id flags start true only when an id was supplied; DoSendFrame may
            // later turn them off.
            IncludeRtpStreamIdSdes = localRtpStreamId != null;
			IncludeRepairedRtpStreamIdSdes = localRepairedRtpStreamId != null;
			// When NACK buffering is off, _SendBuffer stays null; every use of it below is guarded
			// by NackEnabled.
			if (NackEnabled)
			{
				_SendBuffer = new SendBuffer<TFrame, TBuffer, TBufferCollection, TFormat>(Type.ToString(), NackConfig.SendBufferLength);
			}
            // Prefix for every log line, made from the lower-cased stream type and the SSRC, for
            // example "video-12345" for a video stream with SSRC 12345.
            _LogScope = string.Format("{0}-{1}", Type.ToString().ToLower(), localSynchronizationSource.ToString());
			_RoundTripTimeFilter = new RoundTripTimeFilter(_LogScope);

			_Context = new Context(localProtectionParameters.ProtectionProfileString, localProtectionParameters.Key, localProtectionParameters.Salt, remoteProtectionParameters.Key, remoteProtectionParameters.Salt)
			{
				LocalSynchronizationSource = localSynchronizationSource
			};

			// This timer measures only the RTP encrypt call in EncryptBuffer.
			_timer = Timers.GetDurationTimer("RTP Encrypt");
        }

        #endregion

        #region Methods

        /// <summary>
        /// Releases the encryption context and the timer. Afterwards DoSendFrame returns the
        /// no-context error, while ResendRtpPacket and SendControlFrames discard their packets. A
        /// second call does nothing because each field is nulled.
        /// </summary>
        public void Destroy()
        {
			if (_Context != null)
			{
				_Context.Destroy();
				_Context = null;
			}

			if (_timer != null)
			{
				_timer.Destroy();
				_timer = null;
			}
		}

        /// <summary>
        /// Builds a point-in-time snapshot from the atomic counters; Codec is null until a
        /// non-injected buffer has been sent.
        /// </summary>
        public MediaSenderStats GetStats()
        {
            return new MediaSenderStats()
            {
                Id = Id,
                Timestamp = DateTime.UtcNow,
                SynchronizationSource = LocalSynchronizationSource,
                RtpStreamId = LocalRtpStreamId,
				RepairedRtpStreamId = LocalRepairedRtpStreamId,
                Codec = GetCodecStats(),
                NackCount = _NacksReceived.Value,
                PliCount = _PlisReceived.Value,
                FirCount = _FirsReceived.Value,
                LrrCount = _LrrsReceived.Value,
                BytesSent = _OctetsSentRtp.Value,
                PacketsSent = _PacketsSentRtp.Value,
                RoundTripTime = RoundTripTime
            };
        }

        /// <summary>
        /// Reports the payload type of the last non-injected buffer. Returns null when nothing has
        /// been sent yet (-1) or when that payload type no longer maps to a negotiated format.
        /// </summary>
        private CodecStats GetCodecStats()
        {
            int payloadType = _CurrentPayloadType;
            if (payloadType == -1)
            {
                return null;
            }

            TFormat currentFormat = FormatParameters.GetNegotiatedFormat(payloadType);
            if (currentFormat == null)
            {
                return null;
            }

            CodecStats codecStats = new CodecStats()
            {
                Id = Id,
                Timestamp = DateTime.UtcNow,
                Name = currentFormat.Name,
                ClockRate = currentFormat.ClockRate,
                Parameters = currentFormat.Parameters,
                PayloadType = payloadType,
                CodecType = CodecType.Encode
            };

            // The channel count is filled only for audio streams whose format really is an
            // AudioFormat.
            if (Type == StreamType.Audio)
            {
                AudioFormat currentAudioFormat = currentFormat as AudioFormat;
                if (currentAudioFormat != null)
                {
                    codecStats.ChannelCount = currentAudioFormat.ChannelCount;
                }
            }

            return codecStats;
        }

		/// <summary>
		/// Preparation must come first because it assigns the sequence numbers, timestamps and
		/// payload types that both send paths serialize. Any error code from it is returned
		/// unchanged. The FEC path is taken only while ProcessReportBlock has FEC switched on.
		/// </summary>
		public int SendFrame(TFrame frame, TBuffer buffer)
		{
			int prepareResult = PrepareBufferForSend(buffer, frame);
			if (prepareResult != MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess)
			{
				return prepareResult;
			}

			if (_FecActivated)
			{
				return DoSendFrameWithFec(frame);
			}

			return DoSendFrame(frame);
		}

		/// <summary>
		/// On first use, this lazily creates the FEC producer and resolves the RED and ULPFEC
		/// payload types once. For each media packet of the frame's last buffer it sends a
		/// RED-wrapped copy, feeds the original to the producer, then sends every FEC packet the
		/// producer has ready. Each FEC packet takes a fresh sequence number.
		/// </summary>
		private int DoSendFrameWithFec(TFrame frame)
		{
			if (_FecProducer == null)
			{
				_FecProducer = new Producer(new Fec.Context());
				_FecKeyFrameParameters = FecConfig.KeyFrameParameters;
				// If the config leaves out key-frame or delta parameters, defaults are built whose
				// only setting is the mask type taken from the Bursty flag.
				if (_FecKeyFrameParameters == null)
				{
					_FecKeyFrameParameters = new FecProtectionParameters()
					{
						MaskType = FecConfig.Bursty ? FecMaskType.Bursty : FecMaskType.Random
					};
				}
				_FecDeltaParameters = FecConfig.DeltaParameters;
				if (_FecDeltaParameters == null)
				{
					_FecDeltaParameters = new FecProtectionParameters()
					{
						MaskType = FecConfig.Bursty ? FecMaskType.Bursty : FecMaskType.Random
					};
				}

				_RedPayloadType = FormatParameters.GetNegotiatedPayloadType(FormatParameters.RedFormat);
				_UlpFecPayloadType = FormatParameters.GetNegotiatedPayloadType(FormatParameters.UlpFecFormat);
			}

			// Key-frame parameters apply only to video frames whose last buffer is a key frame.
			// All audio and delta frames use the delta parameters.
			if (Type == StreamType.Video)
			{
				var videoFrame = frame as VideoFrame;
				if (videoFrame != null)
				{
					if (videoFrame.LastBuffer.IsKeyFrame)
					{
						_FecProducer.SetFecParameters(_FecKeyFrameParameters, 0);
					}
					else
					{
						_FecProducer.SetFecParameters(_FecDeltaParameters, 0);
					}
				}
				else
				{
					_FecProducer.SetFecParameters(_FecDeltaParameters, 0);
				}
			}
			else
			{
				_FecProducer.SetFecParameters(_FecDeltaParameters, 0);
			}

			// ToRtpPackets returns null for a buffer without parsed RTP headers, and this path
			// then fails with the FEC error code.
			TBuffer buffer = frame.LastBuffer;

			int[] rtpHeaderLengths;
			byte[][] rtpPackets = ToRtpPackets(buffer, out rtpHeaderLengths);
			if (rtpPackets == null)
			{
				return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorFecFailure;
			}

			for (var i = 0; i < rtpPackets.Length; i++)
			{
				byte[] rtpPacket = rtpPackets[i];
				int rtpHeaderLength = rtpHeaderLengths[i];
				int rtpPayloadLength = rtpPacket.Length - rtpHeaderLength;

				bool clearFec = true;
				// The RED packet is built from the fully serialized RTP packet. Its header is
				// parsed back so that the cloned buffer carries the RED header and only the bytes
				// after it as payload.
				RedPacket redFecPacket = _FecProducer.BuildRedPacket(rtpPacket, rtpPayloadLength, rtpHeaderLength, _RedPayloadType);
				DataBuffer redFecPacketBuffer = DataBuffer.Wrap(redFecPacket.Data, 0, redFecPacket.Length);
				RtpPacketHeader redFecPacketHeader = RtpPacketHeader.ReadFrom(redFecPacketBuffer);

				// The buffer and frame are cloned so the original frame is not altered. The clone
				// is emptied so that DoSendFrame sees only the RED buffer. Since that buffer has
				// no encrypted copy yet, DoSendFrame encrypts it and adds the result.
				TBuffer redFecBuffer = buffer.Clone();
				redFecBuffer.RtpHeader = redFecPacketHeader;
				redFecBuffer.DataBuffer = redFecPacketBuffer.Subset(redFecPacketHeader.CalculateHeaderLength());
				redFecBuffer.Format = FormatParameters.RedFormat;

				TFrame redFecFrame = frame.Clone();
				redFecFrame.RemoveBuffers();
				redFecFrame.AddBuffer(redFecBuffer);
				DoSendFrame(redFecFrame);

				// If the producer rejects a packet, the method stops with the FEC error. RED
				// packets already sent for earlier packets of this frame stay sent.
				if (clearFec && !_FecProducer.AddRtpPacketAndGenerateFec(rtpPacket, rtpPayloadLength, rtpHeaderLength))
				{
					return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorFecFailure;
				}

				// FEC packets draw from the same sequence counter as media, so they interleave
				// with media sequence numbers. The media sequence number handed back is not
				// stored, but the counter still advances.
				while (_FecProducer.FecAvailable)
				{
					long nextMediaSequenceNumber;
					int nextRtpSequenceNumber = GetNextRtpSequenceNumber(out nextMediaSequenceNumber);
					redFecPacket = _FecProducer.GetFecPacket(_RedPayloadType, _UlpFecPayloadType, nextRtpSequenceNumber, rtpHeaderLength);
					redFecPacketBuffer = DataBuffer.Wrap(redFecPacket.Data, 0, redFecPacket.Length);
					redFecPacketHeader = RtpPacketHeader.ReadFrom(redFecPacketBuffer);

					TBuffer fecBuffer = buffer.Clone();
					fecBuffer.RtpHeader = redFecPacketHeader;
					fecBuffer.DataBuffer = redFecPacketBuffer.Subset(redFecPacketHeader.CalculateHeaderLength());
					fecBuffer.Format = FormatParameters.RedFormat;

					TFrame fecFrame = frame.Clone();
					fecFrame.RemoveBuffers();
					fecFrame.AddBuffer(fecBuffer);
					DoSendFrame(fecFrame);
				}
			}

			return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess;
		}

		/// <summary>
		/// Serializes each header and its payload into one contiguous array and records the header
		/// length so callers can split them again. For example, a 12-byte header with a 100-byte
		/// payload yields a 112-byte array and a length of 12. Returns null when the buffer is not
		/// packetized or when header and payload counts differ.
		/// </summary>
		private byte[][] ToRtpPackets(TBuffer buffer, out int[] rtpHeaderLengths)
		{
			if (!buffer.IsPacketized)
			{
				rtpHeaderLengths = null;
				return null;
			}

			RtpPacketHeader[] rtpHeaders = buffer.RtpHeaders;
			DataBuffer[] dataBuffers = buffer.DataBuffers;

			if (rtpHeaders.Length != dataBuffers.Length)
			{
				rtpHeaderLengths = null;
				return null;
			}

			byte[][] rtpPackets = new byte[rtpHeaders.Length][];
			rtpHeaderLengths = new int[rtpHeaders.Length];

			for (var i = 0; i < rtpPackets.Length; i++)
			{
				RtpPacketHeader rtpHeader = rtpHeaders[i];
				DataBuffer dataBuffer = dataBuffers[i];
				int rtpHeaderLength = rtpHeader.CalculateHeaderLength();
				DataBuffer rtpPacketData = DataBuffer.Allocate(rtpHeaderLength + dataBuffer.Length);
				rtpHeader.WriteTo(rtpPacketData, 0);
				rtpPacketData.Write(dataBuffer, rtpHeaderLength);
				rtpPackets[i] = rtpPacketData.Data;
				rtpHeaderLengths[i] = rtpHeaderLength;
			}

			return rtpPackets;
		}

        /// <summary>
        /// Sends one frame that is already prepared. It writes the frame to the NACK buffer, finds
        /// or creates the encrypted buffer, and sends each encrypted packet. Returns a
        /// MediaTransport send code.
        /// </summary>
        private int DoSendFrame(TFrame frame)
        {
            if (_Context == null)
            {
                _log.Error(_LogScope, "Cannot send frame. No context set. Did you SetParameters and Start?");
                return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorNoEncryptionContext;
            }

            // Once a frame arrives without an id, SDES inclusion of that id stays off. Only the
            // public setter can turn it back on.
            if (IncludeRtpStreamIdSdes && frame.RtpStreamId == null)
            {
                IncludeRtpStreamIdSdes = false;
            }
            if (IncludeRepairedRtpStreamIdSdes && frame.RepairedRtpStreamId == null)
            {
                IncludeRepairedRtpStreamIdSdes = false;
			}

			// The plain frame is stored before encryption, so a retransmission in ResendRtpPacket
			// re-encrypts the stored header and payload.
			if (NackEnabled)
			{
				_SendBuffer.Write(frame);
			}

			// GetBuffer(true, true) is tried first. If it finds nothing, the buffer from
			// GetBuffer(true) is encrypted and added to the frame, so a later lookup of the same
			// frame finds the encrypted copy.
			TBuffer buffer = frame.GetBuffer(true, true);
			if (buffer == null)
			{
				TBuffer dtlsBuffer = frame.GetBuffer(true);
				if (dtlsBuffer == null)
				{
					_log.Error(_LogScope, "Frame has no packetized buffers to send.");
					return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorNoPacketizedBuffers;
				}

				buffer = EncryptBuffer(dtlsBuffer);
				if (buffer == null)
				{
					return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorEncryptionFailed;
				}

				frame.AddBuffer(buffer);
			}

			// Each encrypted packet is freed right after it is handed to the transport.
			foreach (var dataBuffer in buffer.DataBuffers)
			{
				SendEncryptedRtpBuffer(dataBuffer);
				dataBuffer.Free();
			}

			return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess;
        }

		/// <summary>
		/// Retransmits one packet by its 16-bit sequence number. Returns false when NACK buffering
		/// is off, the packet is no longer buffered, there is no context, encryption fails or the
		/// test hook drops it. The encrypted copy is freed in the finally block even if sending
		/// throws.
		/// </summary>
		private bool ResendRtpPacket(int sequenceNumber)
		{
			if (NackEnabled)
			{
				PacketPair packetPair = _SendBuffer.Read(sequenceNumber);
				if (packetPair != null)
				{
					// The context is read once into a local so that a concurrent Destroy cannot
					// null it between the check and the use.
					Context context = _Context;
					if (context == null)
					{
						_log.Warn(_LogScope, string.Format("Discarding outbound frame retransmission. Missing encryption context."));
						return false;
					}

					DataBuffer encryptedRtpBuffer = null;
					try
					{
					    // The same lock as EncryptBuffer serializes all RTP encryption on the
					    // shared context.
					    lock (_EncryptRtpLock)
					    {
					        encryptedRtpBuffer = context.EncryptRtp(packetPair.Header, packetPair.Payload);
					    }
					}
					catch (Exception ex)
					{
						_log.Error(_LogScope, string.Format("Discarding outbound frame retransmission. Encryption failed."), ex);
						return false;
					}

					if (encryptedRtpBuffer == null)
					{
						_log.Error(_LogScope, string.Format("Discarding outbound frame retransmission. Encryption failed."));
						return false;
					}

					try
					{
						return SendEncryptedRtpBuffer(encryptedRtpBuffer);
					}
					finally
					{
						encryptedRtpBuffer.Free();
					}
				}
			}

			return false;
		}

		/// <summary>
		/// Encrypts every header and payload pair of the buffer into a clone marked as encrypted.
		/// If any single packet fails, the whole frame is dropped and default(TBuffer) is returned.
		/// The caller reads that as the encryption-failed code.
		/// </summary>
		private TBuffer EncryptBuffer(TBuffer buffer)
		{
			Context context = _Context;
			if (context == null)
			{
				_log.Error(_LogScope, string.Format("Discarding outbound frame. Missing encryption context."));
				return default(TBuffer);
			}

			DataBuffer[] dataBuffers = buffer.DataBuffers;
			RtpPacketHeader[] rtpHeaders = buffer.RtpHeaders;

			DataBuffer[] encryptedBuffers = new DataBuffer[dataBuffers.Length];
			for (var k = 0; k < dataBuffers.Length; k++)
			{
				// A null header at any index drops the frame before anything is encrypted for that
				// index.
				if (rtpHeaders[k] == null)
				{
					_log.Error(_LogScope, string.Format("Discarding outbound frame. Buffer is missing an RTP header."));
					return default(TBuffer);
				}

				DataBuffer encryptedRtpBuffer = null;
				try
				{
				    lock (_EncryptRtpLock)
				    {
                        try
                        {
                            // The timer sample is taken inside the lock, so time spent waiting for
                            // the lock is not counted.
                            _timer.BeginSample();
                            encryptedRtpBuffer = context.EncryptRtp(rtpHeaders[k], dataBuffers[k]);
                        }
                        finally
                        {
                            _timer.EndSample();
                        }
                    }
				}
				catch (Exception ex)
				{
					_log.Error(_LogScope, string.Format("Discarding outbound frame. Encryption failed."), ex);
					return default(TBuffer);
				}

				if (encryptedRtpBuffer == null)
				{
					_log.Error(_LogScope, string.Format("Discarding outbound frame. Encryption failed."));
					return default(TBuffer);
				}

				encryptedBuffers[k] = encryptedRtpBuffer;
			}

			TBuffer encryptedBuffer = buffer.Clone();
			encryptedBuffer.Format.IsEncrypted = true;
			encryptedBuffer.DataBuffers = encryptedBuffers;
			return encryptedBuffer;
		}

		/// <summary>
		/// Fills in RTP headers in place for every packet of the buffer. It parses raw packets when
		/// needed, rebuilds header extensions, assigns sequence numbers and timestamps, and sets
		/// SSRC, CSRCs and payload type. If an error is returned partway, headers for earlier
		/// indexes have already been changed.
		/// </summary>
		private int PrepareBufferForSend(TBuffer buffer, TFrame frame)
		{
			// A sequence number of -1 marks a packet that still needs one; for example, three data
			// buffers start as [-1, -1, -1].
			if (buffer.SequenceNumbers == null)
			{
				buffer.SequenceNumbers = new long[buffer.DataBuffers.Length];
				for (var j = 0; j < buffer.SequenceNumbers.Length; j++)
				{
					buffer.SequenceNumbers[j] = -1;
				}
			}

			// A buffer that is not packetized holds whole RTP packets. Each is split into a parsed
			// header and a payload view so the code below works on headers alone.
			if (!buffer.IsPacketized)
			{
				buffer.RtpHeaders = new RtpPacketHeader[buffer.DataBuffers.Length];

				for (var k = 0; k < buffer.DataBuffers.Length; k++)
				{
					RtpPacket rtpPacket = RtpPacket.Wrap(buffer.DataBuffers[k]);
					buffer.RtpHeaders[k] = RtpPacketHeader.ReadFrom(rtpPacket.Header);
					buffer.DataBuffers[k] = rtpPacket.Payload;
				}
			}

			if (buffer.DataBuffers.Length != buffer.RtpHeaders.Length)
			{
				_log.Error(_LogScope, string.Format("Discarding outbound frame. Buffer is missing RTP headers."));
				return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorMissingRtpHeaders;
			}

			for (var k = 0; k < buffer.DataBuffers.Length; k++)
			{
				// A missing header is replaced by an empty one, which the rest of this loop fills
				// in.
				if (buffer.RtpHeaders[k] == null)
				{
					buffer.RtpHeaders[k] = new RtpPacketHeader();
				}

                RtpPacketHeader rtpHeader = buffer.RtpHeaders[k];

                // Extensions are rebuilt on every call and replace any existing extension. Only
                // extensions whose negotiated direction includes sending are added, each with the
                // ID registered for its type.
                var headerExtensionElements = new List<HeaderExtensionElement>();

                if (ExtensionParameters.SdesMidDirection == StreamDirection.SendOnly ||
                    ExtensionParameters.SdesMidDirection == StreamDirection.SendReceive)
                {
                    if (frame.Mid != null)
                    {
                        headerExtensionElements.Add(new HeaderSdesMid(frame.Mid)
                        {
                            Id = ExtensionParameters.RtpHeaderExtensionRegistry.RegisteredIdForRtpHeaderExtensionType(HeaderExtensionType.SdesMid)
                        });
                    }
                }
                if (frame.RtpStreamId != null)
                {
                    if (ExtensionParameters.SdesRtpStreamIdDirection == StreamDirection.SendOnly ||
                        ExtensionParameters.SdesRtpStreamIdDirection == StreamDirection.SendReceive)
                    {
                        headerExtensionElements.Add(new HeaderSdesRtpStreamId(frame.RtpStreamId)
                        {
                            Id = ExtensionParameters.RtpHeaderExtensionRegistry
                                .RegisteredIdForRtpHeaderExtensionType(HeaderExtensionType.SdesRtpStreamId)
                        });
                    }
                }
                if (frame.RepairedRtpStreamId != null)
                {
                    if (ExtensionParameters.SdesRepairedRtpStreamIdDirection == StreamDirection.SendOnly ||
                        ExtensionParameters.SdesRepairedRtpStreamIdDirection == StreamDirection.SendReceive)
                    {
                        headerExtensionElements.Add(new HeaderSdesRepairedRtpStreamId(frame.RepairedRtpStreamId)
                        {
                            Id =
                                ExtensionParameters.RtpHeaderExtensionRegistry.RegisteredIdForRtpHeaderExtensionType(
                                    HeaderExtensionType.SdesRepairedRtpStreamId)
                        });
                    }
                }
                if (ExtensionParameters.AbsoluteSenderTimeDirection == StreamDirection.SendOnly ||
                    ExtensionParameters.AbsoluteSenderTimeDirection == StreamDirection.SendReceive)
                {
                    // Absolute send time is taken from the stopwatch at preparation time,
                    // converted to NTP, separately for each packet.
                    headerExtensionElements.Add(new HeaderAbsSendTime(_NetworkTimeProtocol.TicksToNtp(ManagedStopwatch.GetTimestamp()))
                    {
                        Id = ExtensionParameters.RtpHeaderExtensionRegistry.RegisteredIdForRtpHeaderExtensionType(HeaderExtensionType.AbsSendTime)
                    });
                }
                // The one-byte form is always used. With no elements, any earlier extension is
                // cleared.
                if (headerExtensionElements.Count > 0)
                {
                    rtpHeader.HeaderExtension = new HeaderExtension(HeaderExtensionForm.OneByte, headerExtensionElements.ToArray());
                }
                else
                {
                    rtpHeader.HeaderExtension = null;
                }

                // Fresh packets get the next RTP sequence number, and the unwrapped media counter
                // is stored alongside it. For example, a counter at 65535 gives this header 65535
                // and the next packet 0.
                if (buffer.SequenceNumbers[k] == -1)
				{
					long nextMediaSequenceNumber;
					rtpHeader.SequenceNumber = GetNextRtpSequenceNumber(out nextMediaSequenceNumber);
					buffer.SequenceNumbers[k] = nextMediaSequenceNumber;
				}
				else
				{
					// A packet that was already numbered but whose header has a negative sequence
					// number is logged with its format chain. It is then given the stored media
					// sequence number modulo 65536, so 70000 becomes 4464.
					if (rtpHeader.SequenceNumber < 0)
					{
						var builder = new StringBuilder();
						builder.Append(string.Format("Invalid sequence number ({0}).", frame.SequenceNumber.ToString()));
						for (var j = 0; j < frame.Buffers.Length; j++)
						{
							if (j == 0)
							{
								builder.Append(frame.Buffers[j].Format.Name);
							}
							else
							{
								builder.Append(string.Format(" -> {0}", frame.Buffers[j].Format.Name));
							}
						}
						_log.Error(_LogScope, builder.ToString());
						rtpHeader.SequenceNumber = (int)(buffer.SequenceNumbers[k] % 65536);
					}
				}

				// The RTP timestamp is computed once per frame and shared by all its packets. A
				// frame with neither an RTP timestamp nor a media timestamp is discarded.
				if (frame.RtpTimestamp == -1)
				{
					if (frame.Timestamp == -1)
					{
						_log.Error(_LogScope, string.Format("Discarding outbound frame. Timestamp not set."));
						return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorNoTimestamp;
					}

					frame.RtpTimestamp = GetRtpTimestamp(frame.Timestamp);
				}
				rtpHeader.Timestamp = frame.RtpTimestamp;

				frame.SynchronizationSource = LocalSynchronizationSource;
				rtpHeader.SynchronizationSource = LocalSynchronizationSource;
				rtpHeader.ContributingSources = frame.ContributingSources;

				// A format that is not negotiated yields -1, and the frame is discarded. Buffers
				// marked as injected get a payload type but do not change the reported current
				// payload type or the sync reference.
				int negotiatedPayloadType = FormatParameters.GetNegotiatedPayloadType(buffer.Format);
				if (negotiatedPayloadType == -1)
				{
					_log.Error(_LogScope, string.Format("Discarding outbound frame. Buffer is using a non-negotiated format."));
					return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorUnknownPayloadType;
				}
				rtpHeader.PayloadType = negotiatedPayloadType;
				if (!buffer.Format.IsInjected)
				{
					_CurrentPayloadType = negotiatedPayloadType;
				}
			}

			if (!buffer.Format.IsInjected)
			{
				UpdateSynchronization(frame, buffer.Format);
			}

			return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess;
		}

		/// <summary>
		/// Captures the first frame that carries a system timestamp as the reference that
		/// GetSRControlFrame extrapolates from. It is set once and never reset here. Without a
		/// system timestamp it warns once, and sender reports stay suppressed until a reference
		/// exists.
		/// </summary>
		private void UpdateSynchronization(TFrame frame, TFormat format)
		{
			if (_ReferenceSendTimestamp == -1)
			{
				if (frame.SystemTimestamp != -1)
				{
					_ReferenceSendClockRate = format.ClockRate;
					_ReferenceSendTimestamp = frame.Timestamp;
					_ReferenceSendSystemTimestamp = frame.SystemTimestamp;
				}
				else if (!_SystemTimestampWarned)
				{
					_SystemTimestampWarned = true;
					_log.Warn(_LogScope, "Source is sending frames with no system timestamp. Remote peer may not be able to properly synchronize streams.");
				}
			}
		}

		private void UpdateRtpSenderStatistics(int packetLength)
		{
			_PacketsSentRtp.Increment();
			_OctetsSentRtp.Add(packetLength);
		}

		private void UpdateRtcpSenderStatistics(int packetLength)
		{
			_PacketsSentRtcp.Increment();
			_OctetsSentRtcp.Add(packetLength);
		}

		/// <summary>
		/// Returns the current values and then advances them. The media counter never wraps, while
		/// the RTP counter wraps at 65536, so 65535 is returned and the next call returns 0.
		/// </summary>
		private int IncrementRtpSequenceNumber(out long nextMediaSequenceNumber)
		{
			nextMediaSequenceNumber = _CurrentMediaSequenceNumber++;

			var rtpSequenceNumber = _CurrentRtpSequenceNumber++;
			if (_CurrentRtpSequenceNumber == 65536)
			{
				_CurrentRtpSequenceNumber = 0;
			}
			return rtpSequenceNumber;
		}

        private int GetNextRtpSequenceNumber(out long nextMediaSequenceNumber)
        {
            return IncrementRtpSequenceNumber(out nextMediaSequenceNumber);
        }

		/// <summary>
		/// The first timestamp seen becomes the base, whether it comes from a frame or a sender
		/// report. Results are shifted by the random offset and wrapped to 32 bits. For example,
		/// base 1000, timestamp 1960 and offset 70000 give 70960.
		/// </summary>
		private long GetRtpTimestamp(long timestamp)
		{
			if (_SendBaseTimestamp == -1)
			{
				_SendBaseTimestamp = timestamp;
			}
			return (timestamp - _SendBaseTimestamp + _RtpTimestampOffset) % 4294967296;
		}

        #endregion

		#region Control
		/// <summary>
		/// Encrypts all given control frames together in one call under the RTCP lock, counts the
		/// encrypted length and sends it on the RTCP transport. Returns the same send codes as the
		/// media path.
		/// </summary>
		public int SendControlFrames(MediaControlFrame[] controlFrames)
		{
			Packet[] controlPackets = new Packet[controlFrames.Length];
			for (var k = 0; k < controlFrames.Length; k++)
			{
				controlPackets[k] = new Packet(controlFrames[k].DataBuffer);
			}

			Context context = _Context;
			if (context == null)
			{
				_log.Error(_LogScope, string.Format("Discarding outbound control frame(s). Missing encryption context."));
				return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorNoEncryptionContext;
			}

			DataBuffer encryptedRtcpBuffer = null;
			try
			{
			    lock (_EncryptRtcpLock)
			    {
			        encryptedRtcpBuffer = context.EncryptRtcp(controlPackets);
			    }
			}
			catch (Exception ex)
			{
				_log.Error(_LogScope, string.Format("Discarding outbound control frame(s). Encryption failed."), ex);
				return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorEncryptionFailed;
			}

			if (encryptedRtcpBuffer == null)
			{
				_log.Error(_LogScope, string.Format("Discarding outbound control frame(s). Encryption failed."));
				return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameErrorEncryptionFailed;
			}

			UpdateRtcpSenderStatistics(encryptedRtcpBuffer.Length);
			RtcpTransport.Send(encryptedRtcpBuffer);

			return MediaTransport<AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, AudioFormatCollection>.SendFrameSuccess;
		}

		/// <summary>
		/// Every PLI is counted, but one is accepted only if it is the first or if at least
		/// keyFrameIntervalTicks have passed since the last accepted one. With the last acceptance
		/// at T, a request at T+K is accepted and one at T+K-1 is rejected.
		/// </summary>
		public bool CanReceivePli(long keyFrameIntervalTicks, long transportSystemTimestamp)
		{
			_PlisReceived.Increment();

			if (_LastPliReceiveSystemTimestamp == -1 || transportSystemTimestamp - _LastPliReceiveSystemTimestamp >= keyFrameIntervalTicks)
			{
				_LastPliReceiveSystemTimestamp = transportSystemTimestamp;
				return true;
			}

			return false;
		}

		/// <summary>
		/// FIR and LRR share one last-accepted sequence number. A request is accepted if it is the
		/// first, has a newer sequence number, or repeats the same number after the key-frame
		/// interval. An older number is always rejected.
		/// </summary>
		public bool CanReceiveFir(long keyFrameIntervalTicks, long transportSystemTimestamp, int sequenceNumber)
		{
			_FirsReceived.Increment();

			var sequenceNumberDelta = 1;
			if (_LastCcmReceiveSequenceNumber != -1)
			{
				sequenceNumberDelta = CcmUtility.GetSequenceNumberDelta(sequenceNumber, _LastCcmReceiveSequenceNumber);
			}

			if (_LastFirReceiveSystemTimestamp == -1 || sequenceNumberDelta > 0 || (sequenceNumberDelta == 0 && transportSystemTimestamp - _LastFirReceiveSystemTimestamp >= keyFrameIntervalTicks))
			{
				_LastFirReceiveSystemTimestamp = transportSystemTimestamp;
				_LastCcmReceiveSequenceNumber = sequenceNumber;
				return true;
			}

			return false;
		}

		/// <summary>
		/// Same acceptance rule as CanReceiveFir, but with its own timestamp and the shared command
		/// sequence number.
		/// </summary>
		public bool CanReceiveLrr(long keyFrameIntervalTicks, long transportSystemTimestamp, int sequenceNumber)
		{
			_LrrsReceived.Increment();

			var sequenceNumberDelta = 1;
			if (_LastCcmReceiveSequenceNumber != -1)
			{
				sequenceNumberDelta = CcmUtility.GetSequenceNumberDelta(sequenceNumber, _LastCcmReceiveSequenceNumber);
			}

			if (_LastLrrReceiveSystemTimestamp == -1 || sequenceNumberDelta > 0 || (sequenceNumberDelta == 0 && transportSystemTimestamp - _LastLrrReceiveSystemTimestamp >= keyFrameIntervalTicks))
			{
				_LastLrrReceiveSystemTimestamp = transportSystemTimestamp;
				_LastCcmReceiveSequenceNumber = sequenceNumber;
				return true;
			}

			return false;
		}

		/// <summary>
		/// Returns null until a timing reference exists and until RTP has been sent since the last
		/// report; building a report clears that flag. The RTP timestamp is extrapolated from the
		/// reference, so 0.5 s elapsed at a 90000 Hz clock adds 45000 before the value goes through
		/// GetRtpTimestamp. That keeps the same base and offset as the media packets.
		/// </summary>
		public SRControlFrame GetSRControlFrame(ReportBlock[] reportBlocks, long transportSystemTimestamp)
		{
			if (_ReferenceSendSystemTimestamp == -1 || !_SentPacketsSinceLastSRControlFrame)
			{
				return null;
			}

			_SentPacketsSinceLastSRControlFrame = false;

			var srControlFrame = new SRControlFrame(reportBlocks)
			{
				SynchronizationSource = LocalSynchronizationSource,
			};

			if (srControlFrame.RtpTimestamp == 0)
			{
				long systemTimestampDelta = (transportSystemTimestamp - _ReferenceSendSystemTimestamp);
				long timestampDelta = (systemTimestampDelta * _ReferenceSendClockRate) / Constants.TicksPerSecond;
				srControlFrame.RtpTimestamp = GetRtpTimestamp(_ReferenceSendTimestamp + timestampDelta);
			}
			if (srControlFrame.NtpTimestamp == 0)
			{
				srControlFrame.NtpTimestamp = _NetworkTimeProtocol.TicksToNtp(transportSystemTimestamp);
			}
			// Packet and octet counts are the RTP totals counted in SendEncryptedRtpBuffer,
			// including retransmissions and FEC packets.
			if (srControlFrame.PacketCount == 0)
			{
				srControlFrame.PacketCount = _PacketsSentRtp.Value;
			}
			if (srControlFrame.OctetCount == 0)
			{
				srControlFrame.OctetCount = _OctetsSentRtp.Value;
			}

			return srControlFrame;
		}
		#endregion

		#region SDES
        /// <summary>
        /// Read by GetSdesChunk to decide whether the local stream id goes into RTCP SDES.
        /// </summary>
        public bool IncludeRtpStreamIdSdes
        {
            get;
            set;
		}

		public bool IncludeRepairedRtpStreamIdSdes
		{
			get;
			set;
		}

		/// <summary>
		/// Canonical name is always the first item. MID, stream id and repaired stream id follow in
		/// that order, each only when not null.
		/// </summary>
		internal static SdesChunk GetSdesChunk(long ssrc, string canonicalName, string mid, string rtpStreamId, string repairedRtpStreamId)
		{
            var sdesItems = new List<SdesItem>();
            sdesItems.Add(new SdesItem((int)SdesItemType.CanonicalName, canonicalName));

		    if (mid != null)
		    {
                sdesItems.Add(new SdesItem((int)SdesItemType.Mid, mid));
            }

            if (rtpStreamId != null)
            {
                sdesItems.Add(new SdesItem((int)SdesItemType.RtpStreamId, rtpStreamId));
			}

			if (repairedRtpStreamId != null)
			{
				sdesItems.Add(new SdesItem((int)SdesItemType.RepairedRtpStreamId, repairedRtpStreamId));
			}

			return new SdesChunk(ssrc, sdesItems.ToArray());
		}

        /// <summary>
        /// Adds the stream ids only while their include flags are still set, under this sender's
        /// SSRC and canonical name.
        /// </summary>
        public SdesChunk GetSdesChunk(string mid)
		{
            var rtpStreamId = IncludeRtpStreamIdSdes ? LocalRtpStreamId : null;
			var repairedRtpStreamId = IncludeRepairedRtpStreamIdSdes ? LocalRepairedRtpStreamId : null;
            return GetSdesChunk(LocalSynchronizationSource, Parameters.CanonicalName, mid, rtpStreamId, repairedRtpStreamId);
        }
		#endregion

		#region Feedback
		/// <summary>
		/// Round trip time follows the RTCP formula: receive time minus LSR minus DLSR, where DLSR
		/// is in units of 1/65536 s. The receive time is passed through compact NTP so it wraps
		/// like LSR, and one wrap period is added if it seems earlier. For example, LSR at 100.000
		/// s, DLSR 32768 and receive at 100.620 s give 120 ms; negative results are clamped to 0.
		/// </summary>
		public void ProcessReportBlock(ReportBlock reportBlock, long transportSystemTimestamp)
		{
			_ReportBlocksProcessed++;

			if (reportBlock.LastSenderReportTimestamp > 0)
			{
				long lastSenderReportTicks = _NetworkTimeProtocol.CompactNtpToTicks(reportBlock.LastSenderReportTimestamp);
				long delaySinceLastSenderReportTicks = reportBlock.DelaySinceLastSenderReport * Constants.TicksPerSecond / 65536L;
				long receiveTicks = _NetworkTimeProtocol.CompactNtpToTicks(_NetworkTimeProtocol.TicksToCompactNtp(transportSystemTimestamp));
				if (receiveTicks < lastSenderReportTicks)
				{
					receiveTicks += 65536L * Constants.TicksPerSecond;
				}

				_RoundTripTimeFilter.Update((int)MathAssistant.Max(0L, (receiveTicks - lastSenderReportTicks - delaySinceLastSenderReportTicks) / Constants.TicksPerMillisecond));

				// The RTT log is throttled: the first report only starts the clock, and later ones
				// log at most once per ten-second interval, with the level chosen by the
				// thresholds.
				long now = ManagedStopwatch.GetTimestamp();
				if (_LastRoundTripTimeReportSystemTimestamp == -1)
				{
					_LastRoundTripTimeReportSystemTimestamp = now;
				}

				if (now - _LastRoundTripTimeReportSystemTimestamp > _RoundTripTimeReportDelayTicks)
				{
					if (_RoundTripTimeFilter.RoundTripTime > _RoundTripTimeCritical)
					{
						_log.Warn(_LogScope, string.Format("Critical network conditions detected! Round trip time is estimated to be {0}ms, exceeding critical threshold of {1}ms.", _RoundTripTimeFilter.RoundTripTime.ToString(), _RoundTripTimeCritical.ToString()));
					}
					else if (_RoundTripTimeFilter.RoundTripTime > _RoundTripTimeWarning)
					{
						_log.Warn(_LogScope, string.Format("Poor network conditions detected! Round trip time is estimated to be {0}ms, exceeding warning threshold {1}ms.", _RoundTripTimeFilter.RoundTripTime.ToString(), _RoundTripTimeWarning.ToString()));
					}
					else
					{
						_log.Debug(_LogScope, string.Format("Round trip time is estimated to be {0}ms.", _RoundTripTimeFilter.RoundTripTime.ToString()));
					}
					_LastRoundTripTimeReportSystemTimestamp = now;
				}
			}

			// FEC switching starts only after more than MinimumReportsBeforeFec reports.
			// PercentLost is a fraction, so 0.05 becomes 5. With a threshold of 3, FEC turns on at
			// 5 and turns off again when loss drops to 2.
			if (FecEnabled && _ReportBlocksProcessed > FecConfig.MinimumReportsBeforeFec)
			{
				double percentLost = reportBlock.PercentLost * 100d;
				if (_FecActivated)
				{
					if (percentLost < FecConfig.ActivationThreshold)
					{
						_FecActivated = false;
						if (_log.IsDebugEnabled)
						{
							_log.Debug(_LogScope, string.Format("FEC deactivated. {0}% loss is < activation threshold of {1}%.", Utility.FormatDoubleAsPercent(reportBlock.PercentLost, 0), FecConfig.ActivationThreshold.ToString()));
						}
					}
				}
				else if (percentLost >= FecConfig.ActivationThreshold)
				{
					_FecActivated = true;
					if (_log.IsDebugEnabled)
					{
						_log.Debug(_LogScope, string.Format("FEC activated. {0}% loss is >= activation threshold of {1}%.", Utility.FormatDoubleAsPercent(reportBlock.PercentLost, 0), FecConfig.ActivationThreshold.ToString()));
					}
				}
			}

			_OutboundPacketsLostRtp = reportBlock.CumulativeNumberOfPacketsLost;
		}

		/// <summary>
		/// Each generic NACK names one packet plus a bitmask where bit i means packet id plus i.
		/// That id is wrapped to 16 bits, so id 65535 with bit 1 resends packet 0. Statistics are
		/// updated once per control frame, not per NACK entry.
		/// </summary>
		public void ProcessGenericNackControlFrame(GenericNackControlFrame controlFrame)
		{
			foreach (var genericNack in controlFrame.GenericNacks)
			{
				ResendRtpPacket(genericNack.PacketId);

				int packetId = genericNack.PacketId;
				for (var i = 1; i <= genericNack.LostPacketIdPlusLength; i++)
				{
					if (genericNack.GetLostPacketIdPlus(i))
					{
						ResendRtpPacket((packetId + i) % 65536);
					}
				}
			}

			UpdateNackReceiverStatistics();
		}

		/// <summary>
		/// Counts NACK frames and logs their rate at most once per ten-second interval. For
		/// example, 30 frames over 12 s give 30 × TicksPerSecond / (12 × TicksPerSecond) = 2 per
		/// second, a debug-level result.
		/// </summary>
		private void UpdateNackReceiverStatistics()
		{
			_NacksReceived.Increment();
			_NacksReceivedSinceLastReport++;

			long now = ManagedStopwatch.GetTimestamp();
			if (_LastNackRateReportSystemTimestamp == -1)
			{
				_LastNackRateReportSystemTimestamp = now;
			}

			long elapsedTicks = now - _LastNackRateReportSystemTimestamp;
			if (elapsedTicks > _NackRateReportDelayTicks)
			{
				long elapsedMilliseconds = elapsedTicks / Constants.TicksPerMillisecond;
				long nacksPerSecond = (long)_NacksReceivedSinceLastReport * Constants.TicksPerSecond / elapsedTicks;
				if (nacksPerSecond > _NackRateCritical)
				{
					_log.Warn(_LogScope, string.Format("Critical network condition detected! Received {0} generic NACKs per second in the last {1}ms, exceeding critical threshold of {2}.", nacksPerSecond.ToString(), elapsedMilliseconds.ToString(), _NackRateCritical.ToString()));
				}
				else if (nacksPerSecond > _NackRateWarning)
				{
					_log.Warn(_LogScope, string.Format("Poor network condition detected! Received {0} generic NACKs per second in the last {1}ms, exceeding warning threshold of {2}.", nacksPerSecond.ToString(), elapsedMilliseconds.ToString(), _NackRateWarning.ToString()));
				}
				else
				{
					_log.Debug(_LogScope, string.Format("Received {0} generic NACKs per second in the last {1}ms.", nacksPerSecond.ToString(), elapsedMilliseconds.ToString()));
				}

				_NacksReceivedSinceLastReport = 0;
				_LastNackRateReportSystemTimestamp = now;
			}
		}

		/// <summary>
		/// The test hook can replace the packet, or drop it by returning null; a dropped packet is
		/// neither counted nor sent. Counts use the encrypted length and mark that a sender report
		/// is due.
		/// </summary>
		private bool SendEncryptedRtpBuffer(DataBuffer encryptedRtpBuffer)
		{
			Function1<DataBuffer, DataBuffer> testSendingRtpBuffer = TestSendingRtpBuffer;
			if (testSendingRtpBuffer != null)
			{
				encryptedRtpBuffer = testSendingRtpBuffer.Invoke(encryptedRtpBuffer);
				if (encryptedRtpBuffer == null)
				{
					return false;
				}
			}

			UpdateRtpSenderStatistics(encryptedRtpBuffer.Length);
			_SentPacketsSinceLastSRControlFrame = true;
			RtpTransport.Send(encryptedRtpBuffer);
			return true;
		}
		#endregion

		#region Stats
		public NackConfig NackConfig { get; private set; }

		public RedFecConfig FecConfig { get; private set; }

		/// <summary>
		/// True only when a NACK config exists and buffering is not disabled; this also decides
		/// whether _SendBuffer was created.
		/// </summary>
		public bool NackEnabled
		{
			get
			{
				NackConfig nackConfig = NackConfig;
				return nackConfig != null && !nackConfig.DisableBuffering;
			}
		}

		/// <summary>
		/// Gates only the loss-based switching in ProcessReportBlock; the send path checks
		/// _FecActivated.
		/// </summary>
		public bool FecEnabled
		{
			get
			{
				RedFecConfig fecConfig = FecConfig;
				return fecConfig != null && !fecConfig.Disabled;
			}
		}

		public long OctetsSentRtp
		{
			get
			{
				return _OctetsSentRtp.Value;
			}
		}

		public long PacketsSentRtp
		{
			get
			{
				return _PacketsSentRtp.Value;
			}
		}

		public long OctetsSentRtcp
		{
			get
			{
				return _OctetsSentRtcp.Value;
			}
		}

		public long PacketsSentRtcp
		{
			get
			{
				return _PacketsSentRtcp.Value;
			}
		}

		public long NacksReceived
		{
			get
			{
				return _NacksReceived.Value;
			}
		}

		public long PlisReceived
		{
			get
			{
				return _PlisReceived.Value;
			}
		}

		public long FirsReceived
		{
			get
			{
				return _FirsReceived.Value;
			}
		}

		public long LrrsReceived
		{
			get
			{
				return _LrrsReceived.Value;
			}
		}

		public int CurrentPayloadType
		{
			get
			{
				return _CurrentPayloadType;
			}
		}

		public int RoundTripTime
		{
			get
			{
				return _RoundTripTimeFilter.RoundTripTime;
			}
		}
		#endregion

		#region Rtcp Sender
		private AtomicLong _OctetsSentRtp = new AtomicLong();
		private AtomicLong _PacketsSentRtp = new AtomicLong();
		private AtomicLong _OctetsSentRtcp = new AtomicLong();
		private AtomicLong _PacketsSentRtcp = new AtomicLong();
		private AtomicLong _NacksReceived = new AtomicLong();
		private AtomicLong _PlisReceived = new AtomicLong();
		private AtomicLong _FirsReceived = new AtomicLong();
		private AtomicLong _LrrsReceived = new AtomicLong();
		/// <summary>
		/// -1 means no request of that kind has been accepted yet, so the next one is accepted
		/// without the interval check.
		/// </summary>
		private long _LastPliReceiveSystemTimestamp = -1;
		private long _LastFirReceiveSystemTimestamp = -1;
		private long _LastLrrReceiveSystemTimestamp = -1;
		private int _LastCcmReceiveSequenceNumber = -1;
		/// <summary>
		/// -1 until the first non-injected buffer is prepared, which makes GetCodecStats return
		/// null.
		/// </summary>
		private int _CurrentPayloadType = -1;
		private int _OutboundPacketsLostRtp;
		#endregion

		#region Rtcp Receiver
		private int _NacksReceivedSinceLastReport = -1;
		/// <summary>
		/// Minimum gap between NACK-rate log lines; the thresholds below are in NACK frames per
		/// second.
		/// </summary>
		private int _NackRateReportDelayTicks = 10 * Constants.TicksPerSecond;
		private long _LastNackRateReportSystemTimestamp = -1;
		private int _NackRateWarning = 10;
		private int _NackRateCritical = 150;

		private int _RoundTripTimeReportDelayTicks = 10 * Constants.TicksPerSecond;
		private long _LastRoundTripTimeReportSystemTimestamp = -1;
		/// <summary>
		/// Round trip time thresholds in milliseconds for choosing the log level in
		/// ProcessReportBlock.
		/// </summary>
		private int _RoundTripTimeWarning = 300;
		private int _RoundTripTimeCritical = 750;
		
		private string _LogScope;
		#endregion

		#region Sequencing
		private int _CurrentRtpSequenceNumber = LockedRandomizer.Next(0xfc00) + 0x200; // random value between 512 and 65024
		/// <summary>
		/// Unwrapped media counter, starting at 0; the values are stored in buffer SequenceNumbers
		/// and used to rebuild a header sequence number.
		/// </summary>
		private int _CurrentMediaSequenceNumber;
		private SendBuffer<TFrame, TBuffer, TBufferCollection, TFormat> _SendBuffer;
		#endregion

		#region Synchronization
		/// <summary>
		/// Reference clock rate, media timestamp and system timestamp, all -1 until
		/// UpdateSynchronization captures the first frame with a system timestamp.
		/// </summary>
		private int _ReferenceSendClockRate = -1;
		private long _ReferenceSendTimestamp = -1;
		private long _ReferenceSendSystemTimestamp = -1;
		/// <summary>
		/// Set on every RTP send and cleared when a sender report is built; volatile makes the
		/// write visible to other threads.
		/// </summary>
		private volatile bool _SentPacketsSinceLastSRControlFrame;

		private long _SendBaseTimestamp = -1;
		/// <summary>
		/// Added to every RTP timestamp in GetRtpTimestamp, after subtracting the base.
		/// </summary>
		private int _RtpTimestampOffset = LockedRandomizer.Next(0xffff, int.MaxValue); // random value between 65535 and 2147483647
		#endregion

		#region Context
		private Context _Context;
		private volatile bool _SystemTimestampWarned;
		#endregion

		#region RFC 5450 - Transmission Time Offsets in RTP Streams

        /// <summary>
        /// Converts stopwatch ticks to NTP and compact NTP for absolute send time, sender report
        /// timestamps and round trip time.
        /// </summary>
        private NetworkTimeProtocol _NetworkTimeProtocol = new NetworkTimeProtocol(0);
        #endregion

        #region FEC
        private Producer _FecProducer;
		private FecProtectionParameters _FecDeltaParameters;
		private FecProtectionParameters _FecKeyFrameParameters;
		/// <summary>
		/// Written by ProcessReportBlock and read by SendFrame to choose the FEC path for each
		/// frame.
		/// </summary>
		private bool _FecActivated;
		private int _ReportBlocksProcessed;
		private int _RedPayloadType;
		private int _UlpFecPayloadType;
		#endregion

		#region RFC 6051 - Rapid Synchronisation of RTP Flows

        private static ILog _log = Log.GetLogger(typeof (Sender<,,,,>));
        #endregion

		#region Round Trip Time
		private RoundTripTimeFilter _RoundTripTimeFilter;
		#endregion

		/// <summary>
		/// Separate locks let RTP and RTCP encryption on the shared context proceed without
		/// blocking each other.
		/// </summary>
		private object _EncryptRtpLock = new object();
		private object _EncryptRtcpLock = new object();
		private DurationTimer _timer;

		public string Id { get; private set; }

		public Transport RtpTransport
		{
			get;
			internal set;
		}

		public Transport RtcpTransport
		{
			get;
			internal set;
		}

		public StreamType Type { get; private set; }

		public long LocalSynchronizationSource { get; private set; }

		public string LocalRtpStreamId { get; private set; }

		public string LocalRepairedRtpStreamId { get; private set; }

		public IParameters Parameters { get; private set; }

		public IFormatParameters<TFormat> FormatParameters { get; private set; }

        public IExtensionParameters ExtensionParameters { get; private set; }

		public ProtectionParameters LocalProtectionParameters { get; private set; }

		public ProtectionParameters RemoteProtectionParameters { get; private set; }

        /// <summary>
        /// Optional hook run on every encrypted RTP packet before sending; returning null drops the
        /// packet.
        /// </summary>
        public Function1<DataBuffer, DataBuffer> TestSendingRtpBuffer
        {
            get;
            set;
        }

	}
}
