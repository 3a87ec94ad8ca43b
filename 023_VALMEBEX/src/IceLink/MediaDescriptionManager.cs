/*
 * Builds one stream's SDP media section for a local offer or answer, and applies incoming local or
 * remote sections to the negotiated ICE, DTLS, SDES and bundle state held in this object's
 * properties. CreateSdpMediaDescription writes the ICE credentials, mid, connection data,
 * candidates, fingerprint and setup lines, and when SDES applies it stores freshly generated local
 * crypto attributes. ProcessSdpMediaDescription rejects disabled sections, calls the base class,
 * finds the ICE credentials, and decides whether the section is bundled. A bundled section has its
 * per-section state cleared; any other section goes through the non-bundled path, which checks ICE
 * policy, derives default remote candidates, upgrades the transport profile, checks DTLS setup
 * rules and picks an encryption mode. The key and salt properties read whichever crypto attribute
 * arrays were stored last by these calls.
 */
using System;
using System.Collections.Generic;
using System.Linq;

using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Rtp;
using VALMEBEX.IceLink.Ice;

namespace VALMEBEX.IceLink
{
    internal abstract class MediaDescriptionManager : MediaDescriptionManagerBase
    {
		#region Private Fields

		/// <summary>
		/// Written by CreateSdpMediaDescription when SDES is used and by processing a local
		/// description; generated during remote processing if still null; cleared for bundled
		/// sections.
		/// </summary>
		private CryptoAttribute[] _LocalCryptoAttributes;

		/// <summary>
		/// Written only when a remote description is processed; an empty array stands in when the
		/// remote sent no crypto lines.
		/// </summary>
		private CryptoAttribute[] _RemoteCryptoAttributes;

		#endregion

		#region Protected Fields

		#endregion

		#region Properties

		/// <summary>
		/// Set true when creating an offer with ICE, overwritten by VerifyIceSetup on each
		/// non-bundled process call, and cleared for bundled sections.
		/// </summary>
		public bool EnableIceForInternalTransports
		{
			get;
			private set;
		}

		/// <summary>
		/// Built from the m-line port and connection address only when a remote description fails
		/// the ICE policy check; otherwise it keeps its previous value.
		/// </summary>
		public VALMEBEX.IceLink.Ice.Candidate PrimaryRemoteCandidateFromMLine
		{
			get;
			private set;
		}

		/// <summary>
		/// Comes from a=rtcp when that line differs from the primary address or port; otherwise it
		/// uses the port rule in the non-bundled path.
		/// </summary>
		public VALMEBEX.IceLink.Ice.Candidate SecondaryRemoteCandidateFromMLine
		{
			get;
			private set;
		}

		/// <summary>
		/// Set only on a first (non-renegotiation) offer: Controlling when the offer is local,
		/// Controlled when it is remote. Answers leave it unchanged.
		/// </summary>
		public IceRole IceRole
		{
			get;
			private set;
		}

		public IceParameters LocalIceParameters
		{
			get;
			private set;
		}

		public IceParameters RemoteIceParameters
		{
			get;
			private set;
		}

		/// <summary>
		/// Mirrors requirements.Disabled as it was when the section was created.
		/// </summary>
		public bool Disabled
		{
			get;
			private set;
		}

		/// <summary>
		/// Set to Null when the policy is disabled at creation; during remote processing it becomes
		/// Aes128Strong under DTLS, otherwise the first mode both sides share.
		/// </summary>
		public EncryptionMode EncryptionMode
		{
			get;
			private set;
		}

		/// <summary>
		/// True when this section shares another section's transport; see the bundle-group search
		/// in ProcessSdpMediaDescription.
		/// </summary>
		public bool Bundled
		{
			get;
			private set;
		}

		/// <summary>
		/// Starts from requirements on each create or process call. It is then cleared when the
		/// policy is disabled, DTLS parameters are missing, the remote transport is unencrypted, or
		/// no fingerprint is present.
		/// </summary>
		public bool UseDtls
		{
			get;
			private set;
		}

		/// <summary>
		/// Built only when a remote description is processed with DTLS. Processing a later local
		/// answer compares its setup attribute against this role.
		/// </summary>
		public DtlsParameters RemoteDtlsParameters
		{
			get;
			private set;
		}

		public bool UseSdes
		{
			get;
			private set;
		}

		/// <summary>
		/// Returns the first attribute in the chosen array with an AES-CM-128 suite. Null-cipher
		/// suites are skipped, so an array holding only Null suites yields null, and the key and
		/// salt properties then return null.
		/// </summary>
		private CryptoAttribute ObtainFirstAes128CryptoAttribute(bool local)
		{
			CryptoAttribute[] cryptoAttributes = local ? _LocalCryptoAttributes : _RemoteCryptoAttributes;
			if (cryptoAttributes == null) return null;
			foreach (CryptoAttribute cryptoAttribute in cryptoAttributes)
			{
				if (cryptoAttribute.CryptoSuite == CryptoSuite.AesCM128HmacSha180 ||
					cryptoAttribute.CryptoSuite == CryptoSuite.AesCm128HmacSha132)
				{
					return cryptoAttribute;
				}
			}
			return null;
		}

		/// <summary>
		/// Key of the first AES attribute in the local array; null when there is none.
		/// </summary>
		public DataBuffer LocalCryptoKey
		{
			get
			{
				CryptoAttribute cryptoAttribute = ObtainFirstAes128CryptoAttribute(true);
				if (cryptoAttribute != null)
				{
					return cryptoAttribute.GetKey();
				}
				return null;
			}
		}

		/// <summary>
		/// Same lookup as LocalCryptoKey, over the remote attributes.
		/// </summary>
		public DataBuffer RemoteCryptoKey
		{
			get
			{
				CryptoAttribute cryptoAttribute = ObtainFirstAes128CryptoAttribute(false);
				if (cryptoAttribute != null)
				{
					return cryptoAttribute.GetKey();
				}
				return null;
			}
		}

		/// <summary>
		/// Salt from the same attribute that LocalCryptoKey uses.
		/// </summary>
		public DataBuffer LocalCryptoSalt
		{
			get
			{
				CryptoAttribute cryptoAttribute = ObtainFirstAes128CryptoAttribute(true);
				if (cryptoAttribute != null)
				{
					return cryptoAttribute.GetSalt();
				}
				return null;
			}
		}

		/// <summary>
		/// Salt from the same remote attribute that RemoteCryptoKey uses.
		/// </summary>
		public DataBuffer RemoteCryptoSalt
		{
			get
			{
				CryptoAttribute cryptoAttribute = ObtainFirstAes128CryptoAttribute(false);
				if (cryptoAttribute != null)
				{
					return cryptoAttribute.GetSalt();
				}
				return null;
			}
		}

		#endregion

		#region Constructors

		#endregion

		#region Methods

		/// <summary>
		/// Counts the sections already present in sdpMessage for each media type and appends
		/// count+1 when one already exists. For example, zero audio sections gives "audio", one
		/// gives "audio2" and two give "audio3". Media types other than the three are not counted.
		/// </summary>
		internal static string ObtainNewMid(Sdp.Message sdpMessage, StreamType streamType)
		{
			int countR = 0;
			int countW = 0;
			int countA = 0;
			foreach (Sdp.MediaDescription md in sdpMessage.MediaDescriptions)
			{
				var mediaType = md.Media.MediaType;
				if (mediaType == "audio")
				{
					countA++;
				}
				else if (mediaType == "data")
				{
					countR++;
				}
				else if (mediaType == "video")
				{
					countW++;
				}
			}

			switch (streamType)
			{
				case StreamType.Audio:
					return countA == 0 ? "audio" : ("audio" + (countA + 1).ToString());
				case StreamType.Video:
					return countW == 0 ? "video" : ("video" + (countW + 1).ToString());
				case StreamType.Application:
					return countR == 0 ? "data" : ("data" + (countR + 1).ToString());
				default:
					// Any stream type other than Audio, Video or Application throws.
					throw new Exception(string.Format("Unsupported stream type {0}.", streamType.ToString()));
			}
		}

		/// <summary>
		/// As well as returning the new section, this sets EnableIceForInternalTransports,
		/// Disabled, UseDtls, UseSdes and sometimes EncryptionMode and the local crypto attributes,
		/// so later process calls see these values.
		/// </summary>
		public virtual Sdp.MediaDescription CreateSdpMediaDescription(MediaDescriptionRequirements requirements, Sdp.Message sdpMessage, bool isOffer, bool renegotiation)
		{
			var sdpMediaDescription = new Sdp.MediaDescription(new VALMEBEX.IceLink.Sdp.Media());
			var useIce = requirements.UseIce;
			if (useIce)
			{
				// ICE credentials are written only when requirements.UseIce is set. Only offers
				// turn on the internal-transport ICE flag; answers leave it as it was.
				sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.Ice.UfragAttribute(requirements.LocalIceParameters.UsernameFragment));
				sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.Ice.PasswordAttribute(requirements.LocalIceParameters.Password));
				if (isOffer)
				{
					EnableIceForInternalTransports = true;
				}
			}
			// MID
			if (requirements.MediaStreamIdentifier == null) {
				// When no identifier is supplied, the mid is derived from the sections already
				// present in sdpMessage.
				MediaStreamIdAttribute mediaStreamParameter = new MediaStreamIdAttribute(ObtainNewMid (sdpMessage, requirements.StreamType));
				sdpMediaDescription.AddMediaAttribute (mediaStreamParameter);
			} else {
				MediaStreamIdAttribute mediaStreamParameter = new MediaStreamIdAttribute(requirements.MediaStreamIdentifier);
				sdpMediaDescription.AddMediaAttribute (mediaStreamParameter);
			}
			
			var likelyTransportAddress = requirements.LikelyTransportAddress;
			var ipAddress = likelyTransportAddress.IPAddress;
			var port = likelyTransportAddress.Port;
			sdpMediaDescription.ConnectionData = new VALMEBEX.IceLink.Sdp.ConnectionData(ipAddress);
			// A disabled stream gets port 0. ProcessSdpMediaDescription treats port 0 without
			// bundle-only as a rejected section.
			sdpMediaDescription.Media.TransportPort = requirements.Disabled ? 0 : port;
			Disabled = requirements.Disabled;

			foreach (var local in requirements.IceCandidates)
			{
                // Each candidate is marked dispatched even when ICE is off and it is not written
                // into the section.
                local.Dispatched = true;
				if (useIce)
				{
					sdpMediaDescription.AddMediaAttribute(local.SdpCandidateAttribute);
				}
			}

			UseDtls = requirements.UseDtls;
			UseSdes = requirements.UseSdes;

			// A disabled encryption policy overrides both requirement flags; in every other case
			// EncryptionMode is not touched here.
			if (requirements.EncryptionPolicy == EncryptionPolicy.Disabled)
			{
				UseDtls = false;
				UseSdes = false;
				EncryptionMode = IceLink.EncryptionMode.Null;
			}
			if (requirements.SdesPolicy == SdesPolicy.Disabled)
			{
				UseSdes = false;
			}
			// When DTLS parameters are missing, DTLS is switched off quietly; parameters that are
			// present but have no fingerprint throw instead.
			if (UseDtls)
			{
				var dtlsParameters = requirements.DtlsParameters;
				if (dtlsParameters != null)
				{
					UseDtls = true;
					var fingerprint = dtlsParameters.Fingerprint;
					if (fingerprint == null)
					{
						throw new Exception(string.Format(
							"Cannot create SDP media description for local stream {0}: stream is setup to use DTLS but the DTLS fingerprint has not been set in local DTLS parameters.",
							requirements.StreamId));
					}
					sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.Ice.FingerprintAttribute(fingerprint.Algorithm, fingerprint.Value));
					// Auto role, or any renegotiation offer, gives actpass; Client gives active
					// and Server gives passive. The offerer must send actpass, which the
					// local-offer check in the non-bundled path enforces.
					if (dtlsParameters.Role == DtlsRole.Auto || (isOffer && renegotiation))
					{
						sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.SetupAttribute(Setup.ActPass));
					}
					else if (dtlsParameters.Role == DtlsRole.Client)
					{
						sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.SetupAttribute(Setup.Active));
					}
					else if (dtlsParameters.Role == DtlsRole.Server)
					{
						sdpMediaDescription.AddMediaAttribute(new VALMEBEX.IceLink.Sdp.SetupAttribute(Setup.Passive));
					}
				}
				else
				{
					UseDtls = false;
				}
			}
			// Each call generates new keys and replaces any local attributes stored earlier.
			if (UseSdes && requirements.EncryptionModes != null)
			{
				_LocalCryptoAttributes = GenerateCryptoAttributes(requirements.EncryptionModes);
				foreach (var cryptoAtt in _LocalCryptoAttributes)
				{
					sdpMediaDescription.AddMediaAttribute(cryptoAtt);
				}
			}
			return sdpMediaDescription;
		}

		/// <summary>
		/// Under Required, a missing ufrag or password throws, with a message that depends on
		/// whether the description is local. Under Negotiated, ICE is enabled only when both are
		/// present. Any other policy disables it. The result is also stored in
		/// EnableIceForInternalTransports.
		/// </summary>
		private bool VerifyIceSetup(MediaDescriptionRequirements requirements, VALMEBEX.IceLink.Sdp.Ice.UfragAttribute username, VALMEBEX.IceLink.Sdp.Ice.PasswordAttribute password, bool local)
		{
			var icePolicy = requirements.IcePolicy;
			bool hasAuth = password != null && username != null;
			bool enable = false;
			if (icePolicy == IcePolicy.Required)
			{
				if (!hasAuth)
				{
					if (local)
					{
						throw new Exception(string.Format(
							"Local IcePolicy is set to Required, but the ice username and password have been removed from the local description effectively disabling support for ICE for stream {0} of type {1}.",
							requirements.StreamId, requirements.StreamType.ToString()));
					}

					throw new Exception(string.Format(
						"Local IcePolicy is set to Required, but the remote client does not support ICE for stream {0} of type {1}.",
						requirements.StreamId, requirements.StreamType.ToString()));
				}
				enable = true;
			}
			else if (icePolicy == IcePolicy.Negotiated)
			{
				if (!hasAuth)
				{
					if (local)
					{
						Log.Debug(string.Format(
							"Local client does not support ICE for stream {0} of type {1} because ice-password and username have been removed from description. Ice will be disabled for this stream.",
							requirements.StreamId, requirements.StreamType.ToString()));
					}
					else
					{
						Log.Debug(string.Format(
							"Remote client does not support ICE for stream {0} of type {1}. Ice will be disabled for this stream.",
							requirements.StreamId, requirements.StreamType.ToString()));
					}
					enable = false;
				}
				else
				{
					if (!local)
					{
						Log.Debug(string.Format(
							"Remote client supports ICE for stream {0} of type {1}. Ice will be enabled for this stream.",
							requirements.StreamId, requirements.StreamType.ToString()));
					}
					enable = true;
				}
			}
			else
			{
				enable = false;
			}
			EnableIceForInternalTransports = enable;
			return enable;
		}

		/// <summary>
		/// Returns null on success or an Error; exceptions thrown during the ICE checks are turned
		/// into errors rather than passed up.
		/// </summary>
		private Error ProcessSdpMediaDescriptionsForNonBundledMediaSections(bool isLocalDescription, Sdp.Message sdpMessage, Sdp.MediaDescription sdpMediaDescription, MediaDescriptionRequirements requirements, VALMEBEX.IceLink.Sdp.Ice.UfragAttribute iceUfragAttribute, VALMEBEX.IceLink.Sdp.Ice.PasswordAttribute icePasswordAttribute, bool isRenegotiation, bool isOffer)
		{
			try
			{
				// For a local description the check only updates the ICE flag. A remote section
				// without usable ICE gets default candidates built from its m-line.
				if (isLocalDescription)
				{
					VerifyIceSetup(requirements, iceUfragAttribute, icePasswordAttribute, true);
				}
				else if(!VerifyIceSetup(requirements, iceUfragAttribute, icePasswordAttribute, false))
				{
					// create primary and secondary default candidates
					var port = sdpMediaDescription.Media.TransportPort;
					// A media-level c= line takes precedence over the session-level one; if
					// neither exists, no primary candidate is created.
					string ipAddress = null;
					if (sdpMediaDescription.ConnectionData != null)
					{
						ipAddress = sdpMediaDescription.ConnectionData.ConnectionAddress;
					}
					else if (sdpMessage.ConnectionData != null)
					{
						ipAddress = sdpMessage.ConnectionData.ConnectionAddress;
					}
					if (ipAddress != null)
					{
						var foundation1 = VALMEBEX.IceLink.Ice.Candidate.GenerateLocalCandidateFoundation(Ice.CandidateType.Unknown,
							ipAddress, null, ProtocolType.Unknown);
						PrimaryRemoteCandidateFromMLine = new VALMEBEX.IceLink.Ice.Candidate(null, foundation1,
							ProtocolType.Udp, ipAddress, port, Ice.CandidateType.Unknown);
					}

					// does rtp description contain a=rtcp
					if (sdpMediaDescription.RtcpAttribute != null)
					{
						var sec_connAddress = sdpMediaDescription.RtcpAttribute.ConnectionAddress;
						var sec_port = sdpMediaDescription.RtcpAttribute.Port;
						// When a=rtcp repeats the primary address and port, no secondary candidate
						// is set.
						if (ipAddress != sec_connAddress || port != sec_port)
						{
							var foundation2 = VALMEBEX.IceLink.Ice.Candidate.GenerateLocalCandidateFoundation(Ice.CandidateType.Unknown,
							sec_connAddress, null, ProtocolType.Unknown);
							SecondaryRemoteCandidateFromMLine = new VALMEBEX.IceLink.Ice.Candidate(null, foundation2,
								ProtocolType.Udp, sec_connAddress, sec_port, Ice.CandidateType.Unknown);

						}
					}
					else
					{
						// assume default
						var secondary_port = 0;
						// For example, port 9 gives 9, port 5004 gives 5005 and port 0 gives 0.
						// Port 500 or 65535 throws, and the catch below reports it as
						// IncompatibleIceSetup.
						if (port == 9)
						{
							// 9 is the discard protocol port, so it is reused for the secondary component
							secondary_port = 9;
						}
						else if (port > 1023 && port < 65535)
						{
							secondary_port = port + 1;
						}
						else if (port != 0) // 0 is allowed
						{
							throw new Exception("SDP description contains invalid port assignment for the default primary (RTP) candidate. Cannot identify the port for the default candidate for the secondary (RTCP) component.");
						}
						var foundation2 = VALMEBEX.IceLink.Ice.Candidate.GenerateLocalCandidateFoundation(Ice.CandidateType.Unknown,
						ipAddress, null, ProtocolType.Unknown);
						SecondaryRemoteCandidateFromMLine = new VALMEBEX.IceLink.Ice.Candidate(null, foundation2,
							ProtocolType.Udp, ipAddress, secondary_port, Ice.CandidateType.Unknown);
					}
				}
			}
			catch (Exception e)
			{
				// Candidates assigned before the throw are kept.
				var err = new Error(ErrorCode.IncompatibleIceSetup, e);
				return err;
			}
			// The fingerprint, setup and crypto lines each fall back to session level when absent
			// from the media section.
			VALMEBEX.IceLink.Sdp.Ice.FingerprintAttribute sdpFingerprintAttribute = null;
			sdpFingerprintAttribute = sdpMediaDescription.FingerprintAttribute;
			if (sdpFingerprintAttribute == null)
			{
				sdpFingerprintAttribute = sdpMessage.GetSessionLevelFingerprintAttribute();
			}
			VALMEBEX.IceLink.Sdp.SetupAttribute sdpSetupAttribute = null;
			sdpSetupAttribute = sdpMediaDescription.SetupAttribute;
			if (sdpSetupAttribute == null)
			{
				sdpSetupAttribute = sdpMessage.GetSessionLevelSetupAttribute();
			}
			VALMEBEX.IceLink.Sdp.CryptoAttribute[] sdpCryptoAttributes = null;
			sdpCryptoAttributes = sdpMediaDescription.CryptoAttributes;
			if (sdpCryptoAttributes == null)
			{
				sdpCryptoAttributes = sdpMessage.GetSessionLevelCryptoAttributes();
			}
			// When DTLS or SDES material is present, an unencrypted profile is rewritten in place
			// in the parsed message. RtpAvpf becomes RtpSavpf, RtpAvp becomes RtpSavp, and
			// application streams take the DTLS/SCTP protocol.
			if (sdpFingerprintAttribute != null || (sdpCryptoAttributes != null && sdpCryptoAttributes.Length > 0))
			{
				var tr = sdpMediaDescription.Media.TransportProtocol;
				if (requirements.StreamType == StreamType.Application)
				{
					if (!VALMEBEX.IceLink.Sdp.Sctp.Media.SupportsEncryption(tr))
					{
						sdpMediaDescription.Media.TransportProtocol = VALMEBEX.IceLink.Sdp.Sctp.Media.DtlsSctpTransportProtocol;
					}
				}
				else
				{
					if (!Sdp.Rtp.Media.SupportsEncryption(tr))
					{
						if (sdpMediaDescription.Media.TransportProtocol == Sdp.Rtp.Media.RtpAvpfTransportProtocol)
						{
							sdpMediaDescription.Media.TransportProtocol = Sdp.Rtp.Media.RtpSavpfTransportProtocol;
						}
						else if (sdpMediaDescription.Media.TransportProtocol == Sdp.Rtp.Media.RtpAvpTransportProtocol)
						{
							sdpMediaDescription.Media.TransportProtocol = Sdp.Rtp.Media.RtpSavpTransportProtocol;
						}
					}
				}
			}
			// Everything below runs only on first negotiation; a renegotiation keeps the
			// previously set roles, crypto attributes, modes and ICE parameters.
			if (!isRenegotiation)
			{
				var supportsEncryptionTransport = false;
				var transportProtocol = sdpMediaDescription.Media.TransportProtocol;
				if (requirements.StreamType == StreamType.Application)
				{
					supportsEncryptionTransport = VALMEBEX.IceLink.Sdp.Sctp.Media.SupportsEncryption(transportProtocol);
				}
				else
				{
					supportsEncryptionTransport = Sdp.Rtp.Media.SupportsEncryption(transportProtocol);
				}
				// Only remote descriptions are checked against policy. Under Negotiated an
				// unencrypted transport drops DTLS and sets the mode to Null; under Required it
				// returns StreamEncryptionMismatch.
				if (!isLocalDescription && requirements.EncryptionPolicy != EncryptionPolicy.Disabled)
				{
					if (requirements.EncryptionPolicy == EncryptionPolicy.Negotiated)
					{
						if (!supportsEncryptionTransport)
						{
							Log.Debug(string.Format("Remote peer does not support encryption for stream {0}. Disabling encryption support locally.", requirements.StreamId));
							UseDtls = false;
							EncryptionMode = IceLink.EncryptionMode.Null;
						}
					}
					else if (requirements.EncryptionPolicy == EncryptionPolicy.Required && !supportsEncryptionTransport)
					{
						Log.Debug(string.Format("Remote peer does not support encryption for stream {0}. Local policy is set to Require. Cannot proceed.", requirements.StreamId));
						return new Error(ErrorCode.StreamEncryptionMismatch,
							new Exception(string.Format("Remote peer does not support encryption for stream {0}. Local policy is set to Require.Cannot proceed.", requirements.StreamId)));
					}
				}
				var originalUseDtls = UseDtls;
				// DTLS stays on only when a fingerprint is present. A local answer that removes
				// the fingerprint and so turns DTLS off is rejected.
				UseDtls = sdpFingerprintAttribute != null && UseDtls;
				if (UseDtls != originalUseDtls && !isOffer &&	isLocalDescription)
				{
					return new Error(ErrorCode.LocalDescriptionError,
						new Exception("The endpoint in answering mode attempted to modify encryption algorithm in the local session description."));
				}
				if (isOffer)
				{
					IceRole = isLocalDescription ? IceRole.Controlling : IceRole.Controlled;
				}

				if (isLocalDescription)
				{
					// The local array is replaced by whatever the description carries, possibly
					// null, so edited crypto lines are what the key properties then return.
					_LocalCryptoAttributes = sdpCryptoAttributes;
					if (sdpSetupAttribute != null)
					{
						// An offer must use actpass and an answer must not. An answer also may not
						// take the role the remote already holds, that is Passive against a remote
						// Server or Active against a remote Client.
						if (isOffer && sdpSetupAttribute.Setup != Setup.ActPass)
						{
							// local is offer (this) remote is answer (sdp)
							return new Error(ErrorCode.LocalDescriptionError,
								new Exception("The endpoint that is the offerer MUST use the setup attribute value of setup:actpass"));
						}
						else if (!isOffer && sdpSetupAttribute.Setup == Setup.ActPass)
						{
							return new Error(ErrorCode.LocalDescriptionError,
								new Exception("The endpoint that is the answerer MUST use either a setup attribute value of setup:active or setup:passive"));
						}
						else if (!isOffer &&
							((sdpSetupAttribute.Setup == Sdp.Setup.Passive && RemoteDtlsParameters.Role == DtlsRole.Server)
							|| (sdpSetupAttribute.Setup == Sdp.Setup.Active && RemoteDtlsParameters.Role == DtlsRole.Client)))
						{
							return new Error(ErrorCode.LocalDescriptionError,
								new Exception("The endpoint that is the answerer attempted to modify local Dtls role that has already been negotiated with the offerer"));
						}
					}
				}
				else
				{
					// An empty array stands in for a missing remote array so the loops below run
					// without a null check.
					_RemoteCryptoAttributes = sdpCryptoAttributes;

					if (_RemoteCryptoAttributes == null)
					{
						_RemoteCryptoAttributes = new CryptoAttribute[] { };
					}

					if (_LocalCryptoAttributes == null)
					{
						// This covers answering without having created SDES lines earlier.
						_LocalCryptoAttributes = MediaDescriptionManager.GenerateCryptoAttributes(requirements.EncryptionModes);
					}

					// Each remote suite is mapped to a mode in remote order; unrecognised suites
					// add nothing.
					List<EncryptionMode> remoteModes = new List<EncryptionMode>();
					foreach (var remoteCryptoAttribute in _RemoteCryptoAttributes)
					{
						if (remoteCryptoAttribute.CryptoSuite == CryptoSuite.AesCM128HmacSha180)
						{
							remoteModes.Add(IceLink.EncryptionMode.Aes128Strong);
						}
						else if (remoteCryptoAttribute.CryptoSuite == CryptoSuite.AesCm128HmacSha132)
						{
							remoteModes.Add(IceLink.EncryptionMode.Aes128Weak);
						}
						else if (remoteCryptoAttribute.CryptoSuite == CryptoSuite.NullHmacSha180)
						{
							remoteModes.Add(IceLink.EncryptionMode.NullStrong);
						}
						else if (remoteCryptoAttribute.CryptoSuite == CryptoSuite.NullHmacSha132)
						{
							remoteModes.Add(IceLink.EncryptionMode.NullWeak);
						}

						foreach (var localCryptoAttribute in _LocalCryptoAttributes)
						{
							// When a local attribute compares equal with ==, it takes the remote
							// tag.
							if (remoteCryptoAttribute == localCryptoAttribute)
							{
								localCryptoAttribute.Tag = remoteCryptoAttribute.Tag;
							}
						}
					}

					// active maps to Client, passive to Server, and actpass or a missing line
					// stays Auto before being passed to Negotiate.
					DtlsRole dtlsRole = DtlsRole.Auto;
					if (sdpSetupAttribute != null)
					{
						if (sdpSetupAttribute.Setup == Sdp.Setup.Active)
						{
							dtlsRole = DtlsRole.Client;
						}
						else if (sdpSetupAttribute.Setup == Sdp.Setup.Passive)
						{
							dtlsRole = DtlsRole.Server;
						}
					}

					List<EncryptionMode> modes = new List<EncryptionMode>();

					if (requirements.EncryptionPolicy != EncryptionPolicy.Disabled)
					{
						// With no DTLS and no crypto lines, Null is the only candidate, so it is
						// chosen only if the local modes include Null.
						if (UseDtls)	//dtls is being used
						{
							dtlsRole = requirements.DtlsParameters.Negotiate(dtlsRole);
							var fps = new DtlsFingerprint[] { new DtlsFingerprint(sdpFingerprintAttribute.HashFunction,
								sdpFingerprintAttribute.Fingerprint) };
							RemoteDtlsParameters = new DtlsParameters(dtlsRole, fps);
						}
						else if(remoteModes.Count == 0)
						{
							remoteModes.Add(IceLink.EncryptionMode.Null);
						}
						// Remote order decides. For example, remote [Aes128Weak, Aes128Strong]
						// against local [Aes128Strong, Aes128Weak] gives modes [Aes128Weak,
						// Aes128Strong], and Aes128Weak is picked.
						foreach (var remoteMode in remoteModes)
						{
							foreach (var localMode in requirements.EncryptionModes)
							{
								if (remoteMode == localMode)
								{
									modes.Add(remoteMode);
									break;
								}
							}
						}
					}
					// Null is the fallback when nothing matches or the policy is disabled.
					if (modes.Count == 0)
					{
						modes.Add(IceLink.EncryptionMode.Null);
					}
					// DTLS overrides the SDES choice with Aes128Strong.
					EncryptionMode = UseDtls ? IceLink.EncryptionMode.Aes128Strong : modes[0];
				}

				// A missing ufrag becomes the empty string and a missing password stays null.
				string ufrag = string.Empty;
				string pwd = null;
				if (iceUfragAttribute != null)
				{
					ufrag = iceUfragAttribute.Ufrag;
				}
				if (icePasswordAttribute != null)
				{
					pwd = icePasswordAttribute.Password;
				}
				if (isLocalDescription)
				{
					LocalIceParameters = new IceParameters(ufrag, pwd);
				}
				else
				{
					RemoteIceParameters = new IceParameters(ufrag, pwd);
				}
			}
			return null;
		}

		/// <summary>
		/// A bundled section uses another section's transport, so its own ICE, candidate and crypto
		/// state is cleared. UseDtls, EncryptionMode and IceRole are left unchanged.
		/// </summary>
		private Error ProcessSdpMediaDescriptionsForBundledMediaSections()
		{
			EnableIceForInternalTransports = false;
			PrimaryRemoteCandidateFromMLine = null;
			SecondaryRemoteCandidateFromMLine = null;
			_RemoteCryptoAttributes = null;
			_LocalCryptoAttributes = null;
			LocalIceParameters = null;
			RemoteIceParameters = null;
			return null;
		}

		/// <summary>
		/// Entry point for each section index. The returned Error is null on success.
		/// </summary>
		public override Error ProcessSdpMediaDescription(MediaDescriptionRequirementsBase mediaRequirements, Sdp.Message sdpMessage, int index, bool isLocalDescription, bool isRenegotiation, bool isOffer)
		{
			var requirements = (MediaDescriptionRequirements)mediaRequirements;
			var sdpMediaDescription = sdpMessage.MediaDescriptions[index];

			// Port 0 without bundle-only, or a disabled stream, is treated as a rejection unless
			// the session or the media direction is inactive. Rejection sets
			// requirements.Disabled, which then persists. For example, port 0 with a=inactive
			// carries on processing.
			if ((sdpMediaDescription.Media.TransportPort == 0 && sdpMediaDescription.BundleOnly == false) || requirements.Disabled)
			{
				var sessionLevelDirection = sdpMessage.GetSessionLevelDirection();
				var streamDirection = sdpMediaDescription.StreamDirection;
				if (requirements.Disabled || (sessionLevelDirection != StreamDirection.Inactive &&
					streamDirection != StreamDirection.Inactive))
				{
					requirements.Disabled = true;
					return new Error(ErrorCode.StreamDisabled,
						new Exception(string.Format("{0} peer rejected session offer.", (isLocalDescription ?
						"Local" : "Remote"))));
				}
			}

			// The flags are reset from requirements after the base call so that downgrades from an
			// earlier call do not carry over.
			base.ProcessSdpMediaDescription(mediaRequirements, sdpMessage, index, isLocalDescription, isRenegotiation, isOffer);
			UseDtls = requirements.UseDtls;
			UseSdes = requirements.UseSdes;
			LocalIceParameters = requirements.LocalIceParameters;
			VALMEBEX.IceLink.Sdp.Ice.UfragAttribute iceUfragAttribute = null;
			// The ufrag and password fall back to session level when absent from the section.
			iceUfragAttribute = sdpMediaDescription.IceUfragAttribute;
			if (iceUfragAttribute == null)
			{
				iceUfragAttribute = sdpMessage.GetSessionLevelIceUfragAttribute();
			}
			VALMEBEX.IceLink.Sdp.Ice.PasswordAttribute icePasswordAttribute = null;
			icePasswordAttribute = sdpMediaDescription.IcePasswordAttribute;
			if (icePasswordAttribute == null)
			{
				icePasswordAttribute = sdpMessage.GetSessionLevelIcePasswordAttribute();
			}
			// A bundle-only section is bundled unless the bundle policy is disabled.
			Bundled = sdpMediaDescription.BundleOnly && requirements.BundlePolicy != BundlePolicy.Disabled;
			if (!Bundled)
			{
				int i = 0;
				var seenFirstMid = false;
				var bundleGroups = sdpMessage.BundleGroups;
				// Searches the BUNDLE groups for this section's mid, stopping once it is found.
				// The first mid of a group is not bundled. A later mid is bundled under MaxBundle,
				// and under MaxCompatibility except while processing a local offer. For example,
				// with group [audio, video], "video" in a remote answer under MaxCompatibility is
				// bundled, but in a local offer it is not.
				for (; i < bundleGroups.Length && (!Bundled && !seenFirstMid); i++)
				{
					var mids = bundleGroups[i].Mids;
					for (int j = 0; j < mids.Length && (!Bundled && !seenFirstMid); j++)
					{
						var mid = mids[j];
						var mediaStreamId = sdpMediaDescription.GetMediaStreamIdentifierAttribute();
						if (mid == mediaStreamId.IdentificationTag)
						{
							if (j == 0)
							{
								seenFirstMid = true;
								continue;
							}
							Bundled = requirements.BundlePolicy == BundlePolicy.MaxBundle ||
								(requirements.BundlePolicy == BundlePolicy.MaxCompatibility && !(isOffer & isLocalDescription));
						}
					}
				}
			}
			if (Bundled)
			{
				return ProcessSdpMediaDescriptionsForBundledMediaSections();
			}
			return ProcessSdpMediaDescriptionsForNonBundledMediaSections(isLocalDescription, sdpMessage, sdpMediaDescription, requirements, iceUfragAttribute, icePasswordAttribute, isRenegotiation, isOffer);
		}

		/// <summary>
		/// Makes one attribute per AES or Null mode, in input order, and skips any other mode. Each
		/// gets a fresh key from a hex-decoded generated id and a salt cut to its first 14 bytes.
		/// </summary>
		internal static CryptoAttribute[] GenerateCryptoAttributes(EncryptionMode[] encryptionModes)
		{
			var cryptoAttributes = new List<CryptoAttribute>();

			foreach (var encMode in encryptionModes)
			{
				if (encMode == IceLink.EncryptionMode.Aes128Strong ||
					encMode == IceLink.EncryptionMode.Aes128Weak ||
					encMode == IceLink.EncryptionMode.NullStrong ||
					encMode == IceLink.EncryptionMode.NullWeak)
				{
					var key = BitAssistant.GetHexBytes(Utility.GenerateId());
					var saltString = Utility.GenerateId();
					var salt = BitAssistant.GetHexBytes(saltString);
					salt = BitAssistant.SubArray(salt, 0, 14);
					var suite = CryptoSuite.GetCryptoSuite(encMode);
					cryptoAttributes.Add(new CryptoAttribute(1,
						suite).SetKeySalt(key, salt));
				}
			}
			return cryptoAttributes.ToArray();
		}

		#endregion
	}
}
