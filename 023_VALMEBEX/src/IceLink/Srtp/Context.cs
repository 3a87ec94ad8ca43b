/*
 * Protects and unprotects RTP and RTCP for one session. The constructor derives separate cipher,
 * salt and HMAC-SHA1 keys for each direction from the local and remote master key and salt. The
 * encrypt and decrypt methods use these keys to encrypt payloads and to append or verify truncated
 * authentication tags. RTP packet indexes combine the 16-bit sequence number with a rollover
 * counter that the GetRtp*PacketIndex methods keep per direction, while RTCP uses a counter that
 * EncryptRtcp writes into each packet. A null profile makes the context Disabled, and every method
 * then passes data through. Destroy raises _Clearing and waits on the per-operation volatile flags
 * before wiping the ciphers; after that, the encrypt and decrypt methods of an enabled context
 * return null.
 */
using System;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Srtp
{
	internal class Context {
			private string _Id = Utility.GenerateId ();
			private string _ProtectionProfile;
			private DataBuffer _LocalKey;
			private DataBuffer _LocalSalt;
			private DataBuffer _RemoteKey;
			private DataBuffer _RemoteSalt;
			/// <summary>
			/// -1 is the initial value; this class only stores and returns these.
			/// </summary>
			private long _LocalSynchronizationSource = -1;
			private long _RemoteSynchronizationSource = -1;
			private VALMEBEX.IceLink.Aes.Counter _RtpEncryptionCounter;
			private VALMEBEX.IceLink.Aes.Counter _RtpDecryptionCounter;
			private MacContext _RtpEncryptionMacContext;
			private MacContext _RtpDecryptionMacContext;
			private int _RtpIntegritySize;
			private VALMEBEX.IceLink.Aes.Counter _RtcpEncryption;
			private VALMEBEX.IceLink.Aes.Counter _RtcpDecryption;
			private MacContext _RtcpEncryptionMacContext;
			private MacContext _RtcpDecryptionMacContext;
			private int _RtcpIntegritySize;
			/// <summary>
			/// Rollover counters: how many times the 16-bit sequence number has wrapped for
			/// outgoing and for incoming RTP.
			/// </summary>
			private long _RtpEncryptionRoc;
			private long _RtpDecryptionRoc;
			/// <summary>
			/// Next SRTCP index to send. It starts at 0 and grows by one per encrypted compound
			/// packet.
			/// </summary>
			private int _SrtcpIndex;
			/// <summary>
			/// -1 means no RTP packet has been indexed yet in that direction; the first packet
			/// seeds it.
			/// </summary>
			private int _RtpEncryptionHighestSequenceNumber = -1;
			private int _RtpDecryptionHighestSequenceNumber = -1;

			/// <summary>
			/// Destroy sets _Clearing once and this class never clears it. Each operation flag is
			/// raised for the duration of one call so Destroy can wait for it.
			/// </summary>
			private volatile bool _Clearing;
			private volatile bool _EncryptingRtp;
			private volatile bool _EncryptingRtcp;
			private volatile bool _DecryptingRtp;
			private volatile bool _DecryptingRtcp;

			public string Id {
				get {
					return _Id;
				}
			}

			public long LocalSynchronizationSource {
				get {
					return _LocalSynchronizationSource;
				}
				set {
					_LocalSynchronizationSource = value;
				}
			}

			public long RemoteSynchronizationSource {
				get {
					return _RemoteSynchronizationSource;
				}
				set {
					_RemoteSynchronizationSource = value;
				}
			}

			public string ProtectionProfile {
				get {
					return _ProtectionProfile;
				}
			}

			public DataBuffer LocalKey {
				get {
					return _LocalKey;
				}
			}

			public DataBuffer LocalSalt {
				get {
					return _LocalSalt;
				}
			}

			public DataBuffer RemoteKey {
				get {
					return _RemoteKey;
				}
			}

			public DataBuffer RemoteSalt {
				get {
					return _RemoteSalt;
				}
			}

			public bool Disabled { get; private set; }

			public Context (string protectionProfile, DataBuffer localKey, DataBuffer localSalt, DataBuffer remoteKey, DataBuffer remoteSalt) {
				//the protection profile is null if SRTP is not being used (data-only applicaiton)
				if(protectionProfile == null) {
					// Returning early leaves every key, counter and MAC context null; each method
					// checks Disabled before touching them.
					Disabled = true;
					return;
				}

				_ProtectionProfile = protectionProfile;

				_LocalKey = localKey;
				_LocalSalt = localSalt;
				_RemoteKey = remoteKey;
				_RemoteSalt = remoteSalt;

				// Key generators seeded from each master key and salt. Each Generate call with a
				// different label yields a separate session key.
				VALMEBEX.IceLink.Aes.Counter localKeyGenerator = new VALMEBEX.IceLink.Aes.Counter (localKey, localSalt, 0);
				VALMEBEX.IceLink.Aes.Counter remoteKeyGenerator = new VALMEBEX.IceLink.Aes.Counter (remoteKey, remoteSalt, 0);

				// Only the AES profiles create ciphers. For the NULL profiles the counters stay
				// null and payloads are copied unencrypted, but the authentication keys below are
				// still derived.
				if(protectionProfile == VALMEBEX.IceLink.Srtp.ProtectionProfile.Aes128CmHmacSha132ProtectionProfileString || protectionProfile == VALMEBEX.IceLink.Srtp.ProtectionProfile.Aes128CmHmacSha180ProtectionProfileString) {
					// A 16-byte cipher key and a 14-byte salt are derived. Local keys feed
					// encryption and remote keys feed decryption.
					DataBuffer secretForLocalRtpCipherKey = localKeyGenerator.Generate (_RtpKeyLabel, 16);
					DataBuffer secretForLocalRtpSaltKey = localKeyGenerator.Generate (_RtpSaltLabel, 14);
					_RtpEncryptionCounter = new VALMEBEX.IceLink.Aes.Counter (secretForLocalRtpCipherKey, secretForLocalRtpSaltKey, 2048);

					DataBuffer secretForLocalRtcpCipherKey = localKeyGenerator.Generate (_RtcpKeyLabel, 16);
					DataBuffer secretForLocalRtcpSaltKey = localKeyGenerator.Generate (_RtcpSaltLabel, 14);
					_RtcpEncryption = new VALMEBEX.IceLink.Aes.Counter (secretForLocalRtcpCipherKey, secretForLocalRtcpSaltKey, 2048);


					DataBuffer secretForRemoteRtpCipherKey = remoteKeyGenerator.Generate (_RtpKeyLabel, 16);
					DataBuffer secretForRemoteRtpSaltKey = remoteKeyGenerator.Generate (_RtpSaltLabel, 14);
					_RtpDecryptionCounter = new VALMEBEX.IceLink.Aes.Counter (secretForRemoteRtpCipherKey, secretForRemoteRtpSaltKey, 2048);

					DataBuffer secretForRemoteRtcpCipherKey = remoteKeyGenerator.Generate (_RtcpKeyLabel, 16);
					DataBuffer secretForRemoteRtcpSaltKey = remoteKeyGenerator.Generate (_RtcpSaltLabel, 14);
					_RtcpDecryption = new VALMEBEX.IceLink.Aes.Counter (secretForRemoteRtcpCipherKey, secretForRemoteRtcpSaltKey, 2048);
				}

				// HMAC-SHA1 keys are 20 bytes and are derived for every profile, since all four
				// profiles authenticate.
				DataBuffer secretForLocalRtpAuthKey = localKeyGenerator.Generate (_RtpAuthLabel, 20);
				_RtpEncryptionMacContext = new MacContext (MacType.HmacSha1, secretForLocalRtpAuthKey);

				DataBuffer secretForLocalRtcpAuthKey = localKeyGenerator.Generate (_RtcpAuthLabel, 20);
				_RtcpEncryptionMacContext = new MacContext (MacType.HmacSha1, secretForLocalRtcpAuthKey);


				DataBuffer secretForRemoteRtpAuthKey = remoteKeyGenerator.Generate (_RtpAuthLabel, 20);
				_RtpDecryptionMacContext = new MacContext (MacType.HmacSha1, secretForRemoteRtpAuthKey);

				DataBuffer secretForRemoteRtcpAuthKey = remoteKeyGenerator.Generate (_RtcpAuthLabel, 20);
				_RtcpDecryptionMacContext = new MacContext (MacType.HmacSha1, secretForRemoteRtcpAuthKey);


				// The _32 profiles truncate the RTP tag to 4 bytes and the others to 10; RTCP
				// always uses 10.
				if(protectionProfile == VALMEBEX.IceLink.Srtp.ProtectionProfile.Aes128CmHmacSha132ProtectionProfileString || protectionProfile == VALMEBEX.IceLink.Srtp.ProtectionProfile.NullHmacSha132ProtectionProfileString) {
					_RtpIntegritySize = 4;
				}
				else {
					_RtpIntegritySize = 10;
				}

				_RtcpIntegritySize = 10;

				// The master-key generators are only needed for derivation and are cleared once
				// all session keys exist.
				remoteKeyGenerator.Clear ();
				localKeyGenerator.Clear ();
			}

			#region Encryption/Decryption

			/// <summary>
			/// Returns 65536 * ROC + sequence number and updates the stored highest sequence and
			/// ROC. Here (long)2 &lt;&lt; 14 is 32768 and (long)2 &lt;&lt; 15 is 65536. Example:
			/// highest 65000, ROC 0, next sequence 10. Since 65000 - 32768 = 32232 &gt; 10, a wrap
			/// is assumed: the ROC becomes 1, the highest becomes 10, and the index is 65546.
			/// </summary>
			public long GetRtpEncryptionPacketIndex (int sequenceNumber, out long roc) {
				// The first packet seeds the highest sequence and uses the stored ROC as is.
				if(_RtpEncryptionHighestSequenceNumber == -1) {
					_RtpEncryptionHighestSequenceNumber = sequenceNumber; //initialize
					roc = _RtpEncryptionRoc;
					return sequenceNumber;
				}

				//RFC 3711 https://tools.ietf.org/html/rfc3711#appendix-A
				long encryptionRocToUse = 0;
				// Lower half: a sequence more than 32768 above the highest is a late packet from
				// before the last wrap, so it uses ROC - 1 without changing stored state. Example:
				// highest 100, ROC 1, sequence 65500 gives index 65500.
				if(_RtpEncryptionHighestSequenceNumber < (long)2 << 14) {
					if(sequenceNumber - _RtpEncryptionHighestSequenceNumber > (long)2 << 14) {
						encryptionRocToUse = (_RtpEncryptionRoc - 1) % ((long)2 << 31);
					}
					else {
						encryptionRocToUse = _RtpEncryptionRoc;
						_RtpEncryptionHighestSequenceNumber = MathAssistant.Max (_RtpEncryptionHighestSequenceNumber, sequenceNumber);
					}
				}
				else {
					// Upper half: a sequence more than 32768 below the highest means the counter
					// wrapped. The ROC is advanced and stored, and the highest restarts at this
					// sequence.
					if((_RtpEncryptionHighestSequenceNumber - ((long)2 << 14)) > sequenceNumber) {
						encryptionRocToUse = (_RtpEncryptionRoc + 1) % ((long)2 << 31);
						_RtpEncryptionHighestSequenceNumber = sequenceNumber;
						_RtpEncryptionRoc = encryptionRocToUse;
					}
					else {
						encryptionRocToUse = _RtpEncryptionRoc;
						_RtpEncryptionHighestSequenceNumber = MathAssistant.Max (_RtpEncryptionHighestSequenceNumber, sequenceNumber);
					}
				}

				roc = encryptionRocToUse;
				return ((long)2 << 15) * encryptionRocToUse + sequenceNumber;
			}

			/// <summary>
			/// Convenience overload that discards the ROC.
			/// </summary>
			public long GetRtpDecryptionPacketIndex (int sequenceNumber) {
				long roc = 0;
				return GetRtpDecryptionPacketIndex (sequenceNumber, out roc);
			}

			/// <summary>
			/// Same rollover estimate as the encryption side, but on separate decryption state, so
			/// incoming and outgoing streams never disturb each other. DecryptRtp may also bump
			/// _RtpDecryptionRoc directly and call this again.
			/// </summary>
			public long GetRtpDecryptionPacketIndex (int sequenceNumber, out long roc) {
				if(_RtpDecryptionHighestSequenceNumber == -1) {
					_RtpDecryptionHighestSequenceNumber = sequenceNumber; //initialize
					roc = _RtpDecryptionRoc;
					return sequenceNumber;
				}

				//RFC 3711 https://tools.ietf.org/html/rfc3711#appendix-A
				long decryptionRocToUse = 0;
				if(_RtpDecryptionHighestSequenceNumber < (long)2 << 14) {
					if(sequenceNumber - _RtpDecryptionHighestSequenceNumber > ((long)2 << 14)) {
						decryptionRocToUse = (_RtpDecryptionRoc - 1) % ((long)2 << 31);
					}
					else {
						decryptionRocToUse = _RtpDecryptionRoc;
						_RtpDecryptionHighestSequenceNumber = MathAssistant.Max (_RtpDecryptionHighestSequenceNumber, sequenceNumber);
					}
				}
				else {
					if((_RtpDecryptionHighestSequenceNumber - (2 << 14)) > sequenceNumber) {
						decryptionRocToUse = (_RtpDecryptionRoc + 1) % ((long)2 << 31);
						_RtpDecryptionHighestSequenceNumber = sequenceNumber;
						_RtpDecryptionRoc = decryptionRocToUse;
					}
					else {
						decryptionRocToUse = _RtpDecryptionRoc;
						_RtpDecryptionHighestSequenceNumber = MathAssistant.Max (_RtpDecryptionHighestSequenceNumber, sequenceNumber);
					}
				}

				roc = decryptionRocToUse;

				return ((long)2 << 15) * decryptionRocToUse + sequenceNumber;
			}

			/// <summary>
			/// Post-increment, so the first SRTCP packet gets index 0.
			/// </summary>
			private int GetRtcpEncryptionPacketIndex () {
				return _SrtcpIndex++;
			}

			/// <summary>
			/// Output layout is header, then payload (encrypted when a cipher exists), then the
			/// truncated tag. Returns null on null input, while clearing, or on any exception,
			/// which is logged.
			/// </summary>
			public DataBuffer EncryptRtp (RtpPacketHeader header, DataBuffer payload) {
				if(header == null || payload == null) {
					return null;
				}

				int headerLength = header.CalculateHeaderLength ();
				int rtpLength = headerLength + payload.Length;

				if(Disabled) {
					// Disabled output carries no tag.
					DataBuffer buffer = DataBufferPool.Instance.Take (rtpLength);
					header.WriteTo (buffer, 0);
					buffer.Write (payload, headerLength);
					return buffer;
				}
					
				// _Clearing is checked before and after raising _EncryptingRtp. If Destroy sets it
				// between the two checks, this call backs out; if Destroy checks the flag after it
				// is raised, Destroy waits.
				if(!_Clearing) {
					DataBuffer encryptedBuffer = null;
					try {
						_EncryptingRtp = true;

						if(!_Clearing) {
							int tagBytesInLengthOfHMACInput = 4;
							int tagLength = _RtpIntegritySize;
							DataBuffer returnBuffer = DataBufferPool.Instance.Take (rtpLength + tagLength);
							header.WriteTo (returnBuffer, 0);

							long rocToUse = 0;

							if(_RtpEncryptionCounter != null) {
								returnBuffer.Write (_RtpEncryptionCounter.Encrypt (payload, header.SynchronizationSource, GetRtpEncryptionPacketIndex (header.SequenceNumber, out rocToUse)), headerLength);
							}
							else {
								returnBuffer.Write (payload, headerLength);
							}
							//Calculate HMAC https://tools.ietf.org/html/rfc3711#section-4.2
							DataBuffer returnBufferForHmacInput = returnBuffer.Subset (0, rtpLength + tagBytesInLengthOfHMACInput);
							returnBufferForHmacInput.Write32 (rocToUse, rtpLength);
							encryptedBuffer = _RtpEncryptionMacContext.Compute (returnBufferForHmacInput);
							DataBuffer encryptedBufferForTag = encryptedBuffer.Subset (0, tagLength);
							returnBuffer.Write (encryptedBufferForTag, rtpLength);

							return returnBuffer;
						}
					}
					catch(Exception ex) {
						_log.Error ("Could not encrypt RTP packet.", ex);
					}
					finally {
						_EncryptingRtp = false;

						if(encryptedBuffer != null) {
							// The full HMAC output is a pooled buffer. Only its first tagLength
							// bytes were copied out, so it is returned to the pool here.
							encryptedBuffer.Free ();
						}
					}
				}

				return null;
			}

			public VALMEBEX.IceLink.Rtp.PacketPair DecryptRtp (DataBuffer encryptedBuffer) {
				return DecryptRtp (encryptedBuffer, null);
		    }

			/// <summary>
			/// Verifies the tag with the tracked ROC and, on failure, retries with ROC - 1 or ROC +
			/// 1 before giving up. Returns the header paired with the decrypted payload. Returns
			/// null when the header can't be read, the packet is shorter than a fixed header plus
			/// tag, authentication fails, or the context is clearing. The caller's buffer is
			/// modified, because the ROC is written over the start of its tag during the checks.
			/// </summary>
			public VALMEBEX.IceLink.Rtp.PacketPair DecryptRtp (DataBuffer encryptedBuffer, RtpPacketHeader header) {
				if(header == null) {
					header = RtpPacketHeader.ReadFrom (encryptedBuffer);
				}
				if(header == null) {
					return null;
				}

				DataBuffer encryptedPayloadBuffer = null;
				int payloadOffset = header.CalculateHeaderLength ();
				int payloadLength = encryptedBuffer.Length - payloadOffset;

				if(Disabled) {
					// Disabled: the payload is everything after the header, with no tag removed.
					return new VALMEBEX.IceLink.Rtp.PacketPair (header, encryptedBuffer.Subset (payloadOffset, payloadLength));
				}

				if(!_Clearing) {
					try
					{
						_DecryptingRtp = true;

						if(!_Clearing)
						{
							// A packet too short for a fixed header and tag falls through and
							// returns null without logging.
							if (encryptedBuffer.Length >= RtpPacketHeader.FixedHeaderLength + _RtpIntegritySize)
							{
								int tagBytesInLengthOfHMACInput = 4;
								int tagLength = _RtpIntegritySize;

								int lengthWithRocButNoTag = encryptedBuffer.Length - tagLength;

								payloadLength -= tagLength;

								// A packet with no payload bytes leaves encryptedPayloadBuffer
								// null.
								if (payloadLength > 0)
								{
									encryptedPayloadBuffer = encryptedBuffer.Subset(payloadOffset, payloadLength);
								}

								// The received tag is copied out first, because each
								// RtpDecryptionTagCheck call writes the ROC over its first 4 bytes
								// inside encryptedBuffer.
								DataBuffer tagCheckBuffer = DataBufferPool.Instance.Take(tagLength);

								try
								{
									tagCheckBuffer.Write(encryptedBuffer.Subset(lengthWithRocButNoTag), 0);
									long decryptionRocToUse = 0;
									// This call already updates the stored highest sequence and
									// ROC before authentication succeeds.
									long encryptedPacketIndex = GetRtpDecryptionPacketIndex(header.SequenceNumber, out decryptionRocToUse);
									DataBuffer hmacInput = encryptedBuffer.Subset(0, lengthWithRocButNoTag + tagBytesInLengthOfHMACInput);

									if (RtpDecryptionTagCheck(tagCheckBuffer, hmacInput, decryptionRocToUse, tagLength, lengthWithRocButNoTag))
									{
										// With a null-cipher profile the decryption counter is
										// null, so the payload is returned as received.
										DataBuffer decryptedBuffer = _RtpDecryptionCounter == null ? encryptedPayloadBuffer : _RtpDecryptionCounter.Decrypt(encryptedPayloadBuffer, header.SynchronizationSource, encryptedPacketIndex, true);

										return new VALMEBEX.IceLink.Rtp.PacketPair(header, decryptedBuffer);
									} 
									else if(header.SequenceNumber < (2 << 14) && decryptionRocToUse > 0) 
									{
										// Reached only for sequences below 32768 when the tracked
										// ROC is above 0. A match at ROC - 1 decrypts with the
										// index shifted down by 65536.
										if (RtpDecryptionTagCheck(tagCheckBuffer, hmacInput, decryptionRocToUse - 1, tagLength, lengthWithRocButNoTag))
										{
											//in cases where a start packet is dropped and we join an ssrc stream midway through, our roc is zero and we can't calculate the proper roc								
											DataBuffer decryptedBuffer = _RtpDecryptionCounter == null ? encryptedPayloadBuffer : _RtpDecryptionCounter.Decrypt (encryptedPayloadBuffer, header.SynchronizationSource, encryptedPacketIndex - ((long)2 << 15), true);

											if (_log.IsDebugEnabled) {
												_log.Debug (string.Format ("Recovered RTP packet after failed decryption. Original auth check failed for sequence number {0}. Packet Header: {1}; Payload Type: {2}; Tag: {3}", header.SequenceNumber.ToString (), encryptedBuffer.Subset (0, 12).ToHexString (), header.PayloadType.ToString (), tagCheckBuffer.Read32 (0).ToString ()));
											}

											return new VALMEBEX.IceLink.Rtp.PacketPair(header, decryptedBuffer);
										}

										// Neither the ROC nor ROC - 1 authenticates, so the packet
										// is dropped without trying ROC + 1.
										_log.Error(string.Format("Could not decrypt RTP. Auth check failed for sequence number {0}. Packet Header: {1}; Payload Type: {2}; Tag: {3}; Packet: {4}", header.SequenceNumber.ToString(), encryptedBuffer.Subset(0, 12).ToHexString(), header.PayloadType.ToString(), tagCheckBuffer.Read32(0).ToString(), encryptedBuffer.ToHexString()));

										return null;
									}
									else if (RtpDecryptionTagCheck (tagCheckBuffer, hmacInput, decryptionRocToUse + 1, tagLength, lengthWithRocButNoTag)) 
									{
										//the current roc we have is still often wrong
										if(header.SequenceNumber >= (2 << 14)) {
											//just try what we know works on Chrome
											DataBuffer decryptedBuffer = _RtpDecryptionCounter == null ? encryptedPayloadBuffer : _RtpDecryptionCounter.Decrypt(encryptedPayloadBuffer, header.SynchronizationSource, encryptedPacketIndex, true);

											if (_log.IsDebugEnabled) {
												_log.Debug(string.Format("Recovered RTP packet after failed decryption due to chrome bug. Original auth check failed for sequence number {0}. Packet Header: {1}; Payload Type: {2}; Tag: {3}", header.SequenceNumber.ToString(), encryptedBuffer.Subset(0, 12).ToHexString(), header.PayloadType.ToString(), tagCheckBuffer.Read32(0).ToString()));
											}

											return new VALMEBEX.IceLink.Rtp.PacketPair (header, decryptedBuffer);
										}

										// Below 32768, a match at ROC + 1 is taken as a missed
										// wrap. The stored ROC is bumped and the index is
										// recomputed from it, so later packets use the new ROC.
										_RtpDecryptionRoc++;
										encryptedPacketIndex = GetRtpDecryptionPacketIndex(header.SequenceNumber, out decryptionRocToUse);

										DataBuffer decryptedBuffer2 = _RtpDecryptionCounter == null ? encryptedPayloadBuffer : _RtpDecryptionCounter.Decrypt(encryptedPayloadBuffer, header.SynchronizationSource, encryptedPacketIndex, true);

										return new VALMEBEX.IceLink.Rtp.PacketPair(header, decryptedBuffer2);
									}
									else
									{
										// No candidate ROC authenticates, so the full packet is
										// logged and dropped.
										_log.Error(string.Format("Could not decrypt RTP. Auth check failed for sequence number {0}. Packet Header: {1}; Payload Type: {2}; Tag: {3}; Packet: {4}", header.SequenceNumber.ToString(), encryptedBuffer.Subset(0, 12).ToHexString(), header.PayloadType.ToString(), tagCheckBuffer.Read32(0).ToString(), encryptedBuffer.ToHexString()));

										return null;
									}
								}
								finally
								{
									// Runs on every exit and returns the tag copy to the pool.
									tagCheckBuffer.Free();
								}
							}
						}
					}
					catch (Exception ex)
					{
						_log.Error("Could not decrypt RTP packet.", ex);
					}
					finally
					{
						_DecryptingRtp = false;
					}
				}

				return null;
			}

			/// <summary>
			/// Writes the candidate ROC at offset rtpLength (the length without the tag), computes
			/// HMAC-SHA1 over hmacInput, and compares its first tagLength bytes with sourceTag.
			/// Repeated calls just overwrite the same 4 bytes. A null MAC result counts as a
			/// mismatch.
			/// </summary>
			private bool RtpDecryptionTagCheck(DataBuffer sourceTag, DataBuffer hmacInput, long decryptionRocToUse, int tagLength, int rtpLength)
			{
				hmacInput.Write32(decryptionRocToUse, rtpLength);
				DataBuffer unencryptedBuffer = _RtpDecryptionMacContext.Compute(hmacInput);
				if (unencryptedBuffer == null)
				{
					return false;
				}
				try
				{
					DataBuffer actualTagBuffer = unencryptedBuffer.Subset(0, tagLength);
					return BitAssistant.SequencesAreEqual(sourceTag.Data, sourceTag.Index, actualTagBuffer.Data, actualTagBuffer.Index, tagLength);
				}
				finally
				{
					unencryptedBuffer.Free();
				}
			}

			/// <summary>
			/// Concatenates the packets into the first packet's buffer, which is resized and
			/// returned, so packets[0].Buffer is changed in place.
			/// </summary>
			public DataBuffer EncryptRtcp (VALMEBEX.IceLink.Rtcp.Packet[] packets) {
				/*RFC 5761: https://tools.ietf.org/html/rfc5761#section-12.2 (disable srtcp encryption because we
				 * are using rtcp-mux which means all RTCP data is authenticaed and encrypted by the DTLS session.
				 */
				if(Disabled) {
					// Disabled: plain concatenation, with no index word and no tag.
					int length = 0;
					foreach(Rtcp.Packet packet in packets) {
						length += packet.Buffer.Length;
					}

					DataBuffer buffer = packets [0].Buffer;
					int offset = buffer.Length;

					buffer.Resize (length);

					for(int i = 1; i < packets.Length; i++) {
						buffer.Write (packets [i].Buffer, offset);
						offset += packets [i].Buffer.Length;
					}

					return buffer;
				}

				if(!_Clearing) {
					DataBuffer computedTagBuffer = null;
					try {
						_EncryptingRtcp = true;

						if(!_Clearing) {
							// Null input gives null and an empty array gives DataBuffer.Empty;
							// neither consumes an index.
							if(packets == null) {
								return null;
							}
							else if(packets.Length == 0) {
								return DataBuffer.Empty;
							}

							int eBitLength = 4;
							int tagLength = _RtcpIntegritySize;

							int totalPacketLength = 0;
							foreach(Rtcp.Packet packet in packets) {
								totalPacketLength += packet.Buffer.Length;
							}

							int distanceToComputedTag = totalPacketLength + eBitLength;

							DataBuffer buffer = packets [0].Buffer;
							int offset = buffer.Length;

							// Output layout is the compound packets, then a 4-byte word holding
							// the flag and index, then the tag. Example: packets of 28 and 32
							// bytes with a 10-byte tag give 74 bytes. Bytes 8-59 are encrypted,
							// the word sits at 60-63, the HMAC covers bytes 0-63, and the tag
							// fills 64-73.
							buffer.Resize (totalPacketLength + eBitLength + tagLength);

							for(int i = 1; i < packets.Length; i++) {
								buffer.Write (packets [i].Buffer, offset);
								offset += packets [i].Buffer.Length;
							}

							//First 8 bits are V/P/RC/PT and next 16 bits are length but not ssrc (+ packet length - 4*header bytes)
							int rtcpEncryptionIndex = GetRtcpEncryptionPacketIndex ();

							//write encryption flag at the end of the packet(s)
							long ssrcBeingEncrypted = buffer.Read32 (4);
							// Everything after the first 8 bytes (common header and sender SSRC)
							// is encrypted. The SSRC read just before and the index are passed to
							// the cipher with it.
							DataBuffer buffer1 = buffer.Subset (8, totalPacketLength - 8);
							if(_RtcpEncryption != null) {
								buffer1 = _RtcpEncryption.Encrypt (buffer1, ssrcBeingEncrypted, rtcpEncryptionIndex);
								buffer.Write (buffer1, 8);
							}
							// The index word goes right after the packets and its flag bit is set;
							// the HMAC below covers this word.
							buffer.Write32 (rtcpEncryptionIndex, totalPacketLength);
							buffer.Write1 (true, totalPacketLength, 0);

							DataBuffer hashBuffer = buffer.Subset (0, distanceToComputedTag);

							computedTagBuffer = _RtcpEncryptionMacContext.Compute (hashBuffer);

							DataBuffer croppedTagBuffer = computedTagBuffer.Subset (0, tagLength);

							buffer.Write (croppedTagBuffer, distanceToComputedTag);

							return buffer;
						}
					}
					catch (Exception ex) {
						_log.Error ("Could not encrypt RTCP packet.", ex);
					} 
					finally {
						_EncryptingRtcp = false;

						if (computedTagBuffer != null)
						{
							computedTagBuffer.Free ();
						}
					}
				}

				return null;
			}

			/// <summary>
			/// Expects the compound packets, the 4-byte flag and index word, and the tag. It
			/// authenticates before decrypting and modifies buffer in place, clearing the flag bit
			/// and decrypting the body.
			/// </summary>
			public VALMEBEX.IceLink.Rtcp.Packet[] DecryptRtcp (DataBuffer buffer) {
				//RFC 5761: https://tools.ietf.org/html/rfc5761#section-12.2 (disable srtcp encryption because we
				//are using rtcp-mux which means all RTCP data is authenticaed and encrypted by the DTLS session.
			    if(Disabled) {
					return Rtcp.Packet.Parse (buffer);
				}

				if(!_Clearing) {
					DataBuffer computedTagBuffer = null;
					try {
						_DecryptingRtcp = true;

						if(!_Clearing) {
							//V/P/RC/PT (8 bits) + ssrc (32 bits) + E (1 bit) + idx+auth tags 
							if(buffer.Length < (12 + _RtcpIntegritySize)) {
								// Shorter input returns null without logging.
								return null;
							}

							int eBitLength = 4;
							int tagLength = _RtcpIntegritySize;

							// Example: 74 bytes with a 10-byte tag give packetRocLength 60 and
							// distanceUptoTag 64. The tag is bytes 64-73, and the HMAC covers
							// bytes 0-63, index word included.
							int packetRocLength = buffer.Length - eBitLength - tagLength;
							int distanceUptoTag = packetRocLength + eBitLength;

							DataBuffer arrivedTagBuffer = buffer.Subset (distanceUptoTag);
							DataBuffer dataUptoTagBuffer = buffer.Subset (0, distanceUptoTag);

							// The tag is checked over the word with its flag still set, so
							// clearing the flag must come after this.
							computedTagBuffer = _RtcpDecryptionMacContext.Compute (dataUptoTagBuffer);

							DataBuffer croppedComputedTag = computedTagBuffer.Subset (0, tagLength);

							if (!BitAssistant.SequencesAreEqual (arrivedTagBuffer.Data, arrivedTagBuffer.Index, croppedComputedTag.Data, croppedComputedTag.Index, tagLength)) {
                            	_log.Error(string.Format("Could not decrypt RTCP. Auth check failed. Packet Header: {0}; Packet: {1}", buffer.Subset(0, 8).ToHexString(), buffer.ToHexString()));
								return null;
							}

							long senderSsrc = buffer.Read32 (4);
							// Clearing the flag bit before the read leaves only the index in
							// rtcpIndex.
							buffer.Write1 (false, packetRocLength, 0);

							long rtcpIndex = buffer.Read32 (packetRocLength);
							DataBuffer b1 = buffer.Subset (8, packetRocLength-8);
							if(_RtcpDecryption != null) {
								b1 = _RtcpDecryption.Decrypt (b1, senderSsrc, rtcpIndex);
								buffer.Write (b1, 8);
							}

							// Only the compound part is parsed; the index word and the tag are
							// left off.
							return Rtcp.Packet.Parse (buffer.Subset (0, packetRocLength));
						}
					}
					catch (Exception ex) {
						_log.Error ("Could not decrypt RTCP packet.", ex);
					}
					finally {
						_DecryptingRtcp = false;

						if (computedTagBuffer != null)
						{
							computedTagBuffer.Free ();
						}
					}
				}

				return null;
			}

			/// <summary>
			/// For an enabled context this blocks, polling every 10 ms, until no operation flag is
			/// raised, then wipes and drops the four ciphers. A disabled context has no ciphers to
			/// release.
			/// </summary>
			public void Destroy () {
				if(!Disabled) {
					_Clearing = true;

					while(_EncryptingRtp || _EncryptingRtcp || _DecryptingRtp || _DecryptingRtcp) {
						ManagedThread.Sleep (10);
					}

					if(_RtpEncryptionCounter != null) {
						_RtpEncryptionCounter.Clear ();
						_RtpEncryptionCounter = null;
					}
					if(_RtcpEncryption != null) {
						_RtcpEncryption.Clear ();
						_RtcpEncryption = null;
					}
					if(_RtpDecryptionCounter != null) {
						_RtpDecryptionCounter.Clear ();
						_RtpDecryptionCounter = null;
					}
					if(_RtcpDecryption != null) {
						_RtcpDecryption.Clear ();
						_RtcpDecryption = null;
					}
				}
			}

			private static ILog _log = Log.GetLogger(typeof(Context));

			/// <summary>
			/// Distinct derivation labels give each key purpose, and each protocol, its own session
			/// key from the same master key.
			/// </summary>
			private static byte _RtpKeyLabel = 0x00;
			private static byte _RtpAuthLabel = 0x01;
			private static byte _RtpSaltLabel = 0x02;
			private static byte _RtcpKeyLabel = 0x03;
			private static byte _RtcpAuthLabel = 0x04;
			private static byte _RtcpSaltLabel = 0x05;

			#endregion
	}
}
