/*
 * Builds and reads the SDP media section for an RTP audio or video stream, and keeps negotiation
 * state between calls. CreateSdpMediaDescription writes a local section from the stream's
 * requirements: rtcp-mux, rtcp and direction lines, one rtpmap per format with RTCP feedback and
 * H.264 fmtp lines, bandwidth lines, and extmap lines taken from a header extension registry.
 * ProcessSdpMediaDescription reads an applied local or remote section back. It resolves the
 * direction, merges extmap entries into the registry, records SSRCs, RIDs, stream and track ids
 * and bandwidth, and turns feedback attributes into the enabled flags. Both methods first copy the
 * REMB and header extension policies from the requirements. The remote support flags and RIDs
 * gathered from a remote offer are what a later local answer uses to strip feedback and assign
 * RIDs.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Used by Stream classes (like AudioStream and VideoStream) to generate and process SDP for a media section.
	/// </summary>
	internal class MediaStreamMediaDescriptionManager<TFormat> : MediaDescriptionManager
		where TFormat : MediaFormat<TFormat>
	{
		#region Fields

		/// <summary>
		/// Payload types on which the remote peer listed an REMB feedback attribute, used as a set
		/// in which every value is 0. RembEnabled needs at least one entry, and a local answer
		/// keeps REMB only on formats whose payload type is present here.
		/// </summary>
		private Dictionary<int, int> _RemoteSupportedRembPayloadTypes = new Dictionary<int, int>();

		/// <summary>
		/// Policies for the four RTP header extensions, copied from the requirements by
		/// ExtractPropertiesFromRequirements. A Disabled policy makes the matching aggregate
		/// direction Inactive whatever the peers offer.
		/// </summary>
		private MediaHeaderExtensionPolicy _AbsoluteSenderTimePolicy;
		private MediaHeaderExtensionPolicy _SdesMidPolicy;
		private MediaHeaderExtensionPolicy _SdesRtpStreamIdPolicy;
		private MediaHeaderExtensionPolicy _SdesRepairedRtpStreamIdPolicy;

		/// <summary>
		/// Starts Disabled, so RembEnabled stays false until requirements with a Negotiated REMB
		/// policy have been extracted.
		/// </summary>
		private RembPolicy _RembPolicy = RembPolicy.Disabled;

		/// <summary>
		/// These SSRC and RID lists are rebuilt each time a description of the matching side is
		/// processed, so they describe only the last local or last remote section.
		/// </summary>
		private List<long> _LocalSynchronizationSources = new List<long>();
		private List<long> _RemoteSynchronizationSources = new List<long>();

		private List<string> _LocalSendRtpStreamIds = new List<string>();
		private List<string> _LocalReceiveRtpStreamIds = new List<string>();

		private List<string> _RemoteSendRtpStreamIds = new List<string>();
		private List<string> _RemoteReceiveRtpStreamIds = new List<string>();

		/// <summary>
		/// Starts true, so an initial offer gets a feedback-capable RTP profile before anything is
		/// known about the remote peer. It is replaced from the remote transport protocol once a
		/// remote section is processed.
		/// </summary>
		private bool _RemoteSupportsRtcpFeedback = true;

		private StreamDirection _LocalDirection = StreamDirection.Unset;
		private StreamDirection _RemoteDirection = StreamDirection.Unset;

		/// <summary>
		/// Each header extension keeps one direction per side. The local one comes from the
		/// requirements and then from the applied local extmap line; the remote one comes only from
		/// remote extmap lines. Remote Unset means the remote peer has not yet said anything about
		/// the extension; after a remote section without it, the value becomes Inactive.
		/// </summary>
		private StreamDirection _AbsoluteSenderTimeLocalDirection = StreamDirection.Unset;
		private StreamDirection _AbsoluteSenderTimeRemoteDirection = StreamDirection.Unset;

		private StreamDirection _SdesMidLocalDirection = StreamDirection.Unset;
		private StreamDirection _SdesMidRemoteDirection = StreamDirection.Unset;

		private StreamDirection _SdesRtpStreamIdLocalDirection = StreamDirection.Unset;
		private StreamDirection _SdesRtpStreamIdRemoteDirection = StreamDirection.Unset;

		private StreamDirection _SdesRepairedRtpStreamIdLocalDirection = StreamDirection.Unset;
		private StreamDirection _SdesRepairedRtpStreamIdRemoteDirection = StreamDirection.Unset;

		/// <summary>
		/// One logger is shared by every closed generic type, because it is keyed to the open
		/// generic type.
		/// </summary>
		private static ILog _log = Log.GetLogger(typeof(MediaStreamMediaDescriptionManager<>));

		#endregion

		#region Constructors

		/// <summary>
		/// Creates a MediaStreamMediaDescriptionManager with default settings.
		/// </summary>
		public MediaStreamMediaDescriptionManager()
			: base()
		{
			// These feedback flags are assumed on until a description is processed. For video they
			// are recomputed from policy and remote support, while audio leaves these three
			// untouched.
			this.NackPliEnabled = true;
			this.CcmFirEnabled = true;
			this.CcmLrrEnabled = true;
		}

		#endregion

		#region Properties

		/// <summary>
		/// Gets whether or not the remote peer supports RTCP based NACK/PLI.
		/// </summary>
		public bool RemoteSupportsNackPli { get; private set; }

		/// <summary>
		/// Gets whether or not the local peer supports RTCP based NACK/PLI.
		/// </summary>
		public bool NackPliEnabled { get; private set; }

		/// <summary>
		/// Gets whether or not the remote peer supports RTCP based NACKs.
		/// </summary>
		private bool RemoteSupportsNack { get; set; }

		/// <summary>
		/// Gets whether the local peer supports RTCP based NACK.
		/// </summary>
		public bool NackEnabled { get; private set; }

		/// <summary>
		/// Gets whether or not the remote peer supports RTCP based FIR.
		/// </summary>
		public bool RemoteSupportsCcmFir { get; private set; }

		/// <summary>
		/// Gets whether or not the local peer supports RTCP based FIR.
		/// </summary>
		public bool CcmFirEnabled { get; private set; }

		/// <summary>
		/// Gets whether or not the remote peer supports RTCP based LRR.
		/// </summary>
		public bool RemoteSupportsCcmLrr { get; private set; }

		/// <summary>
		/// Gets whether or not the local peer supports RTCP based LRR.
		/// </summary>
		public bool CcmLrrEnabled { get; private set; }

		/// <summary>
		/// Set once a remote section lists a RED or ULPFEC format. Like the other remote support
		/// flags, it is only ever set to true in this class.
		/// </summary>
		private bool RemoteSupportsRedFec { get; set; }

		/// <summary>
		/// For video, true only when the RED/FEC policy is Negotiated and, outside local offers,
		/// the remote peer lists a FEC format. Audio always forces it false.
		/// </summary>
		public bool RedFecEnabled { get; private set; }

		/// <summary>
		/// Gets whether or not the local peer supports RTCP based
		/// REMB.
		/// </summary>
		public bool RembEnabled
		{
			get
			{
				// Both conditions must hold: the local REMB policy is Negotiated, and the remote
				// peer advertised REMB for at least one payload type. Before any remote
				// description is processed the dictionary is empty, so this is false even with a
				// Negotiated policy.
				return (_RembPolicy == RembPolicy.Negotiated) && (_RemoteSupportedRembPayloadTypes.Count > 0);
			}
		}

		/// <summary>
		/// Contains the remote supported bandwidth from the negotiated SDP
		/// </summary>
		public int RemoteBandwidth { get; private set; }

		/// <summary>
		/// Contains all the SSRCs of the local peer
		/// </summary>
		public long[] LocalSynchronizationSources
		{
			get
			{
				return Utility.ToLongArray(_LocalSynchronizationSources);
			}
		}

		/// <summary>
		/// Contains all the SSRCs used by the remote peer.
		/// </summary>
		public long[] RemoteSynchronizationSources
		{
			get
			{
				return Utility.ToLongArray(_RemoteSynchronizationSources);
			}
		}

		/// <summary>
		/// Contains all the send RID values of the local peer
		/// </summary>
		public string[] LocalSendRtpStreamIds
		{
			get
			{
				return Utility.ToStringArray(_LocalSendRtpStreamIds);
			}
		}

		/// <summary>
		/// Contains all the receive RID values of the local peer
		/// </summary>
		public string[] LocalReceiveRtpStreamIds
		{
			get
			{
				return Utility.ToStringArray(_LocalReceiveRtpStreamIds);
			}
		}

		/// <summary>
		/// Contains all the send RID values of the remote peer.
		/// </summary>
		public string[] RemoteSendRtpStreamIds
		{
			get
			{
				return Utility.ToStringArray(_RemoteSendRtpStreamIds);
			}
		}

		/// <summary>
		/// Contains all the receive RID values of the remote peer
		/// </summary>
		public string[] RemoteReceiveRtpStreamIds
		{
			get
			{
				return Utility.ToStringArray(_RemoteReceiveRtpStreamIds);
			}
		}

		/// <summary>
		/// Taken from the remote mslabel SSRC attribute, or from the first word of an msid SSRC
		/// attribute, which wins because it is read afterwards. Keeps its previous value when the
		/// remote section has neither.
		/// </summary>
		public string RemoteDescriptionMediaId { get; private set; }

		/// <summary>
		/// Taken from the remote label SSRC attribute, or from the second word of an msid attribute
		/// when that attribute has one.
		/// </summary>
		public string RemoteDescriptionTrackId { get; private set; }

		/// <summary>
		/// Derived from the remote m-line transport profile and read when choosing the profile for
		/// the local m-line.
		/// </summary>
		public bool RemoteSupportsRtcpFeedback
		{
			get
			{
				return _RemoteSupportsRtcpFeedback;
			}
			private set
			{
				_RemoteSupportsRtcpFeedback = value;
            }
		}
        
		/// <summary>
		/// For an offer this is the local requirement alone. For an answer, and after processing a
		/// description, it is ANDed with the other side's rtcp-mux support.
		/// </summary>
		public bool MultiplexingSupported { get; private set; }

		/// <summary>
		/// Gets or sets the direction of the local stream.
		/// </summary>
		public StreamDirection LocalDirection
		{
			get
			{
				return _LocalDirection;
			}
			set
			{
				_LocalDirection = value;
			}
		}

		/// <summary>
		/// Gets or sets the direction of the remote stream.
		/// </summary>
		public StreamDirection RemoteDirection
		{
			get
			{
				return _RemoteDirection;
			}
			set
			{
				_RemoteDirection = value;
			}
		}

		/// <summary>
		/// Gets the negotiated absolute sender direction.
		/// </summary>
		public StreamDirection AbsoluteSenderTimeDirection
		{
			get
			{
				return CalculateAggregateHeaderDirection(_AbsoluteSenderTimePolicy, _AbsoluteSenderTimeLocalDirection, _AbsoluteSenderTimeRemoteDirection);
			}
		}

		/// <summary>
		/// Gets the local absolute sender direction.
		/// </summary>
		public StreamDirection AbsoluteSenderTimeLocalDirection
		{
			get
			{
				return _AbsoluteSenderTimeLocalDirection;
			}
		}

		/// <summary>
		/// Gets the remote absolute sender direction.
		/// </summary>
		public StreamDirection AbsoluteSenderTimeRemoteDirection
		{
			get
			{
				return _AbsoluteSenderTimeRemoteDirection;
			}
		}

		/// <summary>
		/// Gets the negotiated MID direction.
		/// </summary>
		public StreamDirection SdesMidDirection
		{
			get
			{
				return CalculateAggregateHeaderDirection(_SdesMidPolicy, _SdesMidLocalDirection, _SdesMidRemoteDirection);
			}
		}

		/// <summary>
		/// Gets the local MID direction.
		/// </summary>
		public StreamDirection SdesMidLocalDirection
		{
			get
			{
				return _SdesMidLocalDirection;
			}
		}

		/// <summary>
		/// Gets the remote MID direction.
		/// </summary>
		public StreamDirection SdesMidRemoteDirection
		{
			get
			{
				return _SdesMidRemoteDirection;
			}
		}

		/// <summary>
		/// Gets the negotiated RtpStreamId direction.
		/// </summary>
		public StreamDirection SdesRtpStreamIdDirection
		{
			get
			{
				return CalculateAggregateHeaderDirection(_SdesRtpStreamIdPolicy, _SdesRtpStreamIdLocalDirection, _SdesRtpStreamIdRemoteDirection);
			}
		}

		/// <summary>
		/// Gets the local RtpStreamId direction.
		/// </summary>
		public StreamDirection SdesRtpStreamIdLocalDirection
        {
			get
			{
				return _SdesRtpStreamIdLocalDirection;
			}
		}

		/// <summary>
		/// Gets the remote RtpStreamId direction.
		/// </summary>
		public StreamDirection SdesRtpStreamIdRemoteDirection
		{
			get
			{
				return _SdesRtpStreamIdRemoteDirection;
			}
		}

		/// <summary>
		/// Gets the negotiated RepairedStreamId direction.
		/// </summary>
		public StreamDirection SdesRepairedRtpStreamIdDirection
		{
			get
			{
				return CalculateAggregateHeaderDirection(_SdesRepairedRtpStreamIdPolicy, _SdesRepairedRtpStreamIdLocalDirection, _SdesRepairedRtpStreamIdRemoteDirection);
			}
		}

		/// <summary>
		/// Gets the local RepairedStreamId direction.
		/// </summary>
		public StreamDirection SdesRepairedRtpStreamIdLocalDirection
		{
			get
			{
				return _SdesRepairedRtpStreamIdLocalDirection;
			}
		}

		/// <summary>
		/// Gets the remote RepairedStreamId direction.
		/// </summary>
		public StreamDirection SdesRepairedRtpStreamIdRemoteDirection
		{
			get
			{
				return _SdesRepairedRtpStreamIdRemoteDirection;
			}
		}

		/// <summary>
		/// Decides the direction in which a header extension may actually be used. A Disabled
		/// policy gives Inactive, and if the remote peer has said nothing the local wish stands.
		/// Otherwise the remote direction is mirrored and narrowed by what the local side allows.
		/// Example: remote SendOnly with local SendReceive gives ReceiveOnly; remote ReceiveOnly
		/// with local ReceiveOnly gives Inactive. An Inactive local value always yields Inactive
		/// once the remote side has spoken.
		/// </summary>
		private StreamDirection CalculateAggregateHeaderDirection(MediaHeaderExtensionPolicy policy, StreamDirection localDirection, StreamDirection remoteDirection)
		{
			if (policy == MediaHeaderExtensionPolicy.Disabled)
			{
				// No requirement for header support.

                return StreamDirection.Inactive;
			}

			else
			{
				// Unset is only the initial value here. Once a remote section without this
				// extension has been processed, the remote side is Inactive instead.
				if (remoteDirection == StreamDirection.Unset)
				{
					// The remote peer has not offered the header extension. We should offer, but do not require, it.

					return localDirection;
				}
				else
				{
					// Extension was offered.

					if (remoteDirection == StreamDirection.Inactive)
					{
						// The remote peer is not willing to send or receive the extension.

						return remoteDirection;
					}
					else if (remoteDirection == StreamDirection.SendReceive)
					{
						// The remote peer is willing to send and receive. We should do the same.
						
						if (localDirection != StreamDirection.Unset)
						{
							// We are not required to send and receive any header extensions.

							return localDirection;
						}
						else
						{
							// We are required to send and receive header extensions.

							return StreamDirection.SendReceive;
						}
					}
					else if (remoteDirection == StreamDirection.SendOnly)
					{
						// The remote peer is willing to send, but not receive, the header extension.

						if ((localDirection == StreamDirection.Unset) ||
							(localDirection == StreamDirection.ReceiveOnly) ||
							(localDirection == StreamDirection.SendReceive))
						{
							// Local Unset counts as willing: with no local preference, we accept
							// receiving what the remote peer sends.
							return StreamDirection.ReceiveOnly;
						}
						else
						{
							// We cannot send the header extension, so bail out.

							return StreamDirection.Inactive;
						}
					}
					else if (remoteDirection == StreamDirection.ReceiveOnly)
					{
						// The remote peer is willing to receive, but not send, the header extension.

						if ((localDirection == StreamDirection.Unset) ||
							(localDirection == StreamDirection.SendOnly) ||
							(localDirection == StreamDirection.SendReceive))
						{
							// Mirrors the remote peer's receive-only wish: we send the extension
							// and it receives it.
							return StreamDirection.SendOnly;
						}
						else
						{
							// We cannot receive the header extension, so bail out.

							return StreamDirection.Inactive;
						}
					}

					else
					{
						// Reached for any remote StreamDirection value not handled above. The
						// exception propagates to whoever read the aggregate direction property.
						throw new Exception("Invalid case encountered while trying to identify RTP Header Extension Direction.");
					}
				}
			}
		}

		#endregion

		#region Methods

		#region Header Extensions

		/// <summary>
		/// Created on the first CreateSdpMediaDescription or ProcessSdpMediaDescription call, using
		/// that call's stream direction, and then reused. Later calls only update or populate it.
		/// </summary>
		internal Rtp.HeaderExtensionRegistry RtpHeaderExtensionRegistry { get; private set; }

		/// <summary>
		/// Builds a registry from the local side only: the stream direction plus the current policy
		/// and local direction of each extension.
		/// </summary>
		private Rtp.HeaderExtensionRegistry CreateRtpHeaderRegistry(StreamDirection streamDirection)
		{
			return new Rtp.HeaderExtensionRegistry(
                new Rtp.HeaderExtensionRegistryArgs
                {
                    StreamDirection = streamDirection,
                    AbsoluteSenderTimePolicy = _AbsoluteSenderTimePolicy,
                    AbsoluteSenderTimeDirection = _AbsoluteSenderTimeLocalDirection,
                    SdesMidPolicy = _SdesMidPolicy,
                    SdesMidDirection = _SdesMidLocalDirection,
                    SdesRtpStreamIdPolicy = _SdesRtpStreamIdPolicy,
                    SdesRtpStreamIdDirection = _SdesRtpStreamIdLocalDirection,
                    SdesRepairedRtpStreamIdPolicy = _SdesRepairedRtpStreamIdPolicy,
                    SdesRepairedRtpStreamIdDirection = _SdesRepairedRtpStreamIdLocalDirection
                });
		}

		/// <summary>
		/// Merges the extmap lines of an applied description into the registry and the per-side
		/// direction fields. Lines are gathered from session level and then media level, keyed by
		/// URI; a URI at both levels makes Dictionary.Add throw. For each recognized extension,
		/// this side's direction is stored and the aggregate is recomputed. Only extensions with a
		/// usable aggregate are passed to Populate, carrying that aggregate. Always returns true.
		/// </summary>
		private bool UpdateRtpHeaderExtensionRegistry(Sdp.Message sdpMessage, Sdp.MediaDescription sdpMediaDescription, bool isLocalDescription, bool isOffer, bool isRenegotiation, StreamDirection streamDirection)
		{
			// For local renegotiation offers, the registry is refreshed
			// with the current local settings before the SDP is applied.

			if (isRenegotiation & isOffer & isLocalDescription)
			{
				// Uses the fields just set by ExtractPropertiesFromRequirements, so policy or
				// local direction changes reach the registry before the new offer's extmap lines
				// are merged.
				RtpHeaderExtensionRegistry.Update(new Rtp.HeaderExtensionRegistryArgs
                {
                    StreamDirection = streamDirection,
                    AbsoluteSenderTimePolicy = _AbsoluteSenderTimePolicy,
                    AbsoluteSenderTimeDirection = _AbsoluteSenderTimeLocalDirection,
                    SdesMidPolicy = _SdesMidPolicy,
                    SdesMidDirection = _SdesMidLocalDirection,
                    SdesRtpStreamIdPolicy = _SdesRtpStreamIdPolicy,
                    SdesRtpStreamIdDirection = _SdesRtpStreamIdLocalDirection,
                    SdesRepairedRtpStreamIdPolicy = _SdesRepairedRtpStreamIdPolicy,
                    SdesRepairedRtpStreamIdDirection = _SdesRepairedRtpStreamIdLocalDirection
                });
			}
			
			Dictionary<string, Sdp.Rtp.ExtMapAttribute> extMapAttributes = new Dictionary<string, Sdp.Rtp.ExtMapAttribute>();

			// Session-level extmap lines apply to every media section, so they are merged with
			// this section's own lines.
			Sdp.Attribute[] sessionAttributes = sdpMessage.GetSessionLevelRtpExtMapAttributes();
			if (sessionAttributes != null)
			{
				foreach (Sdp.Rtp.ExtMapAttribute attribute in sessionAttributes)
				{
					extMapAttributes.Add(attribute.Uri, attribute);
				}
			}

			Sdp.Attribute[] mediaAttributes = sdpMediaDescription.GetRtpExtMapAttributes();
			if (mediaAttributes != null)
			{
				foreach (Sdp.Rtp.ExtMapAttribute attribute in mediaAttributes)
				{
					extMapAttributes.Add(attribute.Uri, attribute);
				}
			}

			List<Rtp.HeaderExtensionRegistryElement> extensionsToAdd = new List<Rtp.HeaderExtensionRegistryElement>();

			bool foundAbsSendTime = false;
			bool foundSdesMid = false;
			bool foundSdesRtpStreamIdTime = false;
			bool foundSdesRepairedRtpStreamIdTime = false;

			if (extMapAttributes != null)
			{
				foreach (Sdp.Rtp.ExtMapAttribute attribute in extMapAttributes.Values)
				{
					// URIs that do not map to a known extension give null and are ignored.
					Rtp.HeaderExtensionRegistryElement element = Rtp.HeaderExtensionRegistryElement.GetElementFromAttribute(attribute);

					if (element != null)
					{
						// In a remote description, an extmap line without a direction follows the
						// media direction, so a remote sendonly section implies a sendonly
						// extension. Local elements keep Unset, which the aggregate treats as
						// willing once the remote side has spoken.
						if ((!isLocalDescription) && (element.Direction == StreamDirection.Unset))
						{
							element.Direction = streamDirection;
						}

						if (element.Type == Rtp.HeaderExtensionType.AbsSendTime)
						{
							foundAbsSendTime = true;

							// The field must be written before AbsoluteSenderTimeDirection is read
							// below, because that getter computes the aggregate from these fields.
							if (isLocalDescription)
							{
								_AbsoluteSenderTimeLocalDirection = element.Direction;
							}
							else
							{
								_AbsoluteSenderTimeRemoteDirection = element.Direction;
							}

							// Example: the remote side offers abs-send-time as sendonly, the
							// policy is not Disabled and the local direction is SendReceive. The
							// aggregate is ReceiveOnly, so the element is registered as
							// ReceiveOnly. With a Disabled policy the aggregate is Inactive and
							// the extension is left out.
							if ((AbsoluteSenderTimeDirection != StreamDirection.Inactive) &&
								(AbsoluteSenderTimeDirection != StreamDirection.Unset))
							{
								element.Direction = AbsoluteSenderTimeDirection;
								extensionsToAdd.Add(element);
							}
						}
						else if (element.Type == Rtp.HeaderExtensionType.SdesMid)
						{
							// Same pattern as abs-send-time: store this side's direction first,
							// then register the element with the aggregate direction if that is
							// usable.
							foundSdesMid = true;

							if (isLocalDescription)
							{
								_SdesMidLocalDirection = element.Direction;
							}
							else
							{
								_SdesMidRemoteDirection = element.Direction;
							}

							if ((SdesMidDirection != StreamDirection.Inactive) &&
								(SdesMidDirection != StreamDirection.Unset))
							{
								element.Direction = SdesMidDirection;
								extensionsToAdd.Add(element);
							}
						}
						else if (element.Type == Rtp.HeaderExtensionType.SdesRtpStreamId)
						{
							// Same store-then-register pattern, for the RTP stream id extension.
							foundSdesRtpStreamIdTime = true;

							if (isLocalDescription)
							{
								_SdesRtpStreamIdLocalDirection = element.Direction;
							}
							else
							{
								_SdesRtpStreamIdRemoteDirection = element.Direction;
							}

							if ((SdesRtpStreamIdDirection != StreamDirection.Inactive) &&
								(SdesRtpStreamIdDirection != StreamDirection.Unset))
							{
								element.Direction = SdesRtpStreamIdDirection;
								extensionsToAdd.Add(element);
							}
						}
						else if (element.Type == Rtp.HeaderExtensionType.SdesRepairedRtpStreamId)
						{
							// Same store-then-register pattern, for the repaired RTP stream id
							// extension.
							foundSdesRepairedRtpStreamIdTime = true;

							if (isLocalDescription)
							{
								_SdesRepairedRtpStreamIdLocalDirection = element.Direction;
							}
							else
							{
								_SdesRepairedRtpStreamIdRemoteDirection = element.Direction;
							}

							if ((SdesRepairedRtpStreamIdDirection != StreamDirection.Inactive) &&
								(SdesRepairedRtpStreamIdDirection != StreamDirection.Unset))
							{
								element.Direction = SdesRepairedRtpStreamIdDirection;
								extensionsToAdd.Add(element);
							}
						}
					}
				}
			}

			// An extension missing from this description is recorded as Inactive for this side.
			// Either way the aggregate then becomes Inactive, and stays so until a later
			// description lists the extension again.
			if (isLocalDescription)
			{
				if (!foundAbsSendTime)
				{
					_AbsoluteSenderTimeLocalDirection = StreamDirection.Inactive;
				}

				if (!foundSdesMid)
				{
					_SdesMidLocalDirection = StreamDirection.Inactive;
				}

				if (!foundSdesRtpStreamIdTime)
				{
					_SdesRtpStreamIdLocalDirection = StreamDirection.Inactive;
				}

				if (!foundSdesRepairedRtpStreamIdTime)
				{
					_SdesRepairedRtpStreamIdLocalDirection = StreamDirection.Inactive;
				}
			}
			else
			{
				if (!foundAbsSendTime)
				{
					_AbsoluteSenderTimeRemoteDirection = StreamDirection.Inactive;
				}

				if (!foundSdesMid)
				{
					_SdesMidRemoteDirection = StreamDirection.Inactive;
				}

				if (!foundSdesRtpStreamIdTime)
				{
					_SdesRtpStreamIdRemoteDirection = StreamDirection.Inactive;
				}

				if (!foundSdesRepairedRtpStreamIdTime)
				{
					_SdesRepairedRtpStreamIdRemoteDirection = StreamDirection.Inactive;
				}
			}

			// Only extensions with an aggregate other than Inactive or Unset reach the registry;
			// an empty array is passed when none qualify.
			RtpHeaderExtensionRegistry.Populate(extensionsToAdd.ToArray());

			return true;
		}

		#endregion

		#region Create SDP Offer

		/// <summary>
		/// Adds an RtpMediaDescription to the given SDP message.
		/// </summary>
		/// <param name="requirements">Requirements for this media description.</param>
		/// <param name="sdpMessage">Message to add the RtpMediaDescription.</param>
		/// <param name="isOffer">Whether or not this will be an SDP offer.</param>
		/// <param name="renegotiation">Whether this is a renegotiation or an initial negotiation.</param>
		/// <returns>Returns a created RtpMediaDescription.</returns>
		public override Sdp.MediaDescription CreateSdpMediaDescription(MediaDescriptionRequirements requirements, Sdp.Message sdpMessage, bool isOffer, bool renegotiation)
		{
			// The cast goes through object so the base requirements type can be converted to the
			// generic subtype. A requirements object of any other runtime type throws
			// InvalidCastException.
			MediaStreamMediaDescriptionRequirements<TFormat> mediaStreamRequirements = (MediaStreamMediaDescriptionRequirements<TFormat>)(object)requirements;

			// Must run before anything reads REMB or header extension state, because those fields
			// come from these requirements.
			ExtractPropertiesFromRequirements(mediaStreamRequirements);

			Sdp.MediaDescription webrtcMediaDescription = base.CreateSdpMediaDescription(requirements, sdpMessage, isOffer, renegotiation);

			// In an answer, the value left by processing the remote offer is ANDed in, so rtcp-mux
			// is only added when both sides support it.
			if (isOffer)
			{
				this.MultiplexingSupported = mediaStreamRequirements.MultiplexingSupported;
			}
			else
			{
				this.MultiplexingSupported = this.MultiplexingSupported && mediaStreamRequirements.MultiplexingSupported;
			}

			if (this.MultiplexingSupported)
			{
				webrtcMediaDescription.AddMediaAttribute(new Sdp.Rtcp.MuxAttribute());
			}

			// All "streams" must make an effort to add an RTCP attribute.

			StreamDirection direction = mediaStreamRequirements.Direction;

			// An inactive section gets no a=rtcp line. Otherwise the line carries the likely
			// secondary transport address, with port 0 when this manager is Disabled.
			if (direction != StreamDirection.Inactive)
			{
				string localIceSecondaryTransportAddress = mediaStreamRequirements.LikelySecondaryTransportAddress.IPAddress;

				int localIceSecondaryPort = mediaStreamRequirements.LikelySecondaryTransportAddress.Port;

				webrtcMediaDescription.AddMediaAttribute(new Sdp.Rtcp.Attribute((this.Disabled ? 0 : localIceSecondaryPort), localIceSecondaryTransportAddress));
			}

			// Recorded so ProcessSdpMediaDescription can tell when an applied local description
			// carries a different direction.
			this.LocalDirection = direction;

			Sdp.DirectionAttribute directionAttribute = Sdp.DirectionAttribute.GenerateDirectionAttribute(direction);

			webrtcMediaDescription.AddMediaAttribute(directionAttribute);

			webrtcMediaDescription.Media.MediaType = Sdp.MediaType.FromStreamType(requirements.StreamType);
			// The RTP profile depends on three inputs: remote RTCP feedback support (assumed true
			// before any remote section is seen), whether DTLS is used, and whether encryption is
			// on.
			webrtcMediaDescription.Media.TransportProtocol = Sdp.Rtp.Media.GenerateRtpProfile(requirements.StreamType, this._RemoteSupportsRtcpFeedback, this.UseDtls, (this.EncryptionMode != EncryptionMode.Null));


			// Set RTP properties for each supported codec.

			Sdp.Rtp.MapAttribute formatMapAttribute = null;

			// Policies are read directly from the requirements here, not from the enabled
			// properties. An offer therefore advertises everything the local side permits,
			// regardless of earlier remote support.
			bool redEnabled = mediaStreamRequirements.RedFecPolicy == RedFecPolicy.Negotiated;
			bool nackEnabled = mediaStreamRequirements.NackPolicy == NackPolicy.Negotiated;
			bool nackPliEnabled = mediaStreamRequirements.NackPliPolicy == NackPliPolicy.Negotiated;
			bool ccmFirEnabled = mediaStreamRequirements.CcmFirPolicy == CcmFirPolicy.Negotiated;
			bool ccmLrrEnabled = mediaStreamRequirements.CcmLrrPolicy == CcmLrrPolicy.Negotiated;

			// Stays true only if every format has a fixed bitrate. With no formats it also stays
			// true, and then no bandwidth lines are written.
			bool bandwidthSet = true;

			string formatDescription = "";

			foreach (TFormat format in mediaStreamRequirements.Formats)
			{
				bandwidthSet &= format.IsFixedBitrate;

				bool isFec = FormatIsFec(format.Name);

				// RED and ULPFEC are listed only when the RED/FEC policy is Negotiated; all other
				// formats are always listed.
				if (!isFec || (isFec && redEnabled))
				{
					// original format or enabled format

					formatMapAttribute = new Sdp.Rtp.MapAttribute(format.RegisteredPayloadType, format.Name, format.ClockRate, format.Parameters);
					// Builds the m-line format list in requirement order. For example, payload
					// types 96, 97 and 98 give "96 97 98 " before trimming.
					formatDescription += format.RegisteredPayloadType.ToString() + " ";
					webrtcMediaDescription.AddMediaAttribute(formatMapAttribute);

					// NACK is never put on RED or ULPFEC entries.
					if (nackEnabled && (!isFec))
					{
						// advertise NACK support for all formats (except FEC)

						formatMapAttribute.AddRelatedRtcpFeedbackAttribute(Sdp.Rtcp.FeedbackAttribute.NackAttribute(format.RegisteredPayloadType));
					}

					// PLI, FIR and LRR feedback and H.264 parameters are offered only for video.
					// Unlike NACK, these feedback lines are also added to FEC entries.
					if (requirements.StreamType == StreamType.Video)
					{
						if (nackPliEnabled)
						{
							formatMapAttribute.AddRelatedRtcpFeedbackAttribute(Sdp.Rtcp.FeedbackAttribute.NackPliAttribute(format.RegisteredPayloadType));
						}

						if (ccmFirEnabled)
						{
							formatMapAttribute.AddRelatedRtcpFeedbackAttribute(Sdp.Rtcp.FeedbackAttribute.CcmFirAttribute(format.RegisteredPayloadType));
						}

						if (ccmLrrEnabled)
						{
							formatMapAttribute.AddRelatedRtcpFeedbackAttribute(Sdp.Rtcp.FeedbackAttribute.CcmLrrAttribute(format.RegisteredPayloadType));
						}
						
						// The name check ignores case, so any casing of the H.264 name gets an
						// fmtp line.
						if (format.Name.Equals(VideoFormat.H264Name, StringComparison.OrdinalIgnoreCase))
                        {
							// Add format specific parameters for H.264

							Sdp.FormatParametersAttribute formatSpecificParameters = new Sdp.FormatParametersAttribute(format.RegisteredPayloadType);

							if (format.Profile != null && format.Level != null)
							{
								// Profile and level are joined with no separator into a single
								// profile-level-id value. If either is null, the parameter is
								// omitted.
								formatSpecificParameters.SetFormatSpecificParameter("profile-level-id", string.Join("", new string[] { format.Profile, format.Level }));
							}

							// A non-strict level is signalled with level-asymmetry-allowed=1,
							// allowing different levels in each direction.
							if (!format.LevelIsStrict)
							{
								formatSpecificParameters.SetFormatSpecificParameter("level-asymmetry-allowed", "1");
							}

							if (format.PacketizationMode != null)
							{
								formatSpecificParameters.SetFormatSpecificParameter("packetization-mode", format.PacketizationMode.ToString());
							}

							formatMapAttribute.RelatedFormatParametersAttribute = formatSpecificParameters;
						}

					}

					// REMB is offered whenever the policy is anything but Disabled. RembEnabled,
					// by contrast, also requires Negotiated and remote support.
					if (mediaStreamRequirements.RembPolicy != RembPolicy.Disabled)
					{
						// advertise REMB support for all formats

						formatMapAttribute.AddRelatedRtcpFeedbackAttribute(Sdp.Rtcp.FeedbackAttribute.RembAttribute(format.RegisteredPayloadType));
					}
				}
			}

			// TrimEnd with an empty array removes trailing whitespace, which drops the final space
			// added in the loop.
			webrtcMediaDescription.Media.FormatDescription = formatDescription.TrimEnd(new char[0]);

			// Existing bandwidth lines are removed so that only the ones computed below remain.
			foreach(Sdp.Bandwidth oldBandwidth in webrtcMediaDescription.Bandwidths)
			{
				webrtcMediaDescription.RemoveBandwidth(oldBandwidth);
			}

			int bitrate = mediaStreamRequirements.LocalBandwidth;

			// Bandwidth lines are written only when some format has a variable bitrate and the
			// local bandwidth is positive. TIAS is in bits per second and AS in kilobits, so a
			// LocalBandwidth of 500 gives b=TIAS:500000 and b=AS:500.
			if ((!bandwidthSet) && (bitrate > 0))
			{
				webrtcMediaDescription.AddBandwidth(new Sdp.Bandwidth(Sdp.BandwidthType.TransportIndependentApplicationSpecificMaximum, bitrate * 1000));
				webrtcMediaDescription.AddBandwidth(new Sdp.Bandwidth(Sdp.BandwidthType.ApplicationSpecific, bitrate));
			}

			// Add header extensions.
			if (RtpHeaderExtensionRegistry == null)
			{
				// The first call creates the registry with this section's direction. Later calls
				// reuse it as updated by processed descriptions.
				RtpHeaderExtensionRegistry = CreateRtpHeaderRegistry(direction);
			}

			// The extmap lines come from the registry, adjusted to this section's direction.
			Sdp.Attribute[] extMapAttributes = ObtainRtpExtMapAttributes(RtpHeaderExtensionRegistry, direction);

			foreach (Sdp.Attribute attribute in extMapAttributes)
			{
				webrtcMediaDescription.AddMediaAttribute(attribute);
			}

			return webrtcMediaDescription;
		}

		/// <summary>
		/// Treats RED and ULPFEC as FEC by exact, case-sensitive name match; every other format
		/// name returns false.
		/// </summary>
		private bool FormatIsFec(string formatName)
		{
			if (formatName == MediaFormat<TFormat>.RedName)
			{
				return true;
			}

			if (formatName == MediaFormat<TFormat>.UlpFecName)
			{
				return true;
			}

			return false;
		}

		#endregion

		#region Use SDP Offer

		/// <summary>
		/// Copies the REMB policy and, for each header extension, its policy and local direction.
		/// It runs at the start of both create and process, so local directions recorded from an
		/// earlier extmap line are overwritten each time.
		/// </summary>
		private void ExtractPropertiesFromRequirements(MediaStreamMediaDescriptionRequirements<TFormat> mediaStreamRequirements)
		{                       
			_RembPolicy = mediaStreamRequirements.RembPolicy;

			_AbsoluteSenderTimePolicy = mediaStreamRequirements.AbsoluteSenderTimePolicy;
			_AbsoluteSenderTimeLocalDirection = mediaStreamRequirements.AbsoluteSenderTimeLocalDirection;

			_SdesMidPolicy = mediaStreamRequirements.SdesMidPolicy;
			_SdesMidLocalDirection = mediaStreamRequirements.SdesMidLocalDirection;

			_SdesRtpStreamIdPolicy = mediaStreamRequirements.SdesRtpStreamIdPolicy;
			_SdesRtpStreamIdLocalDirection = mediaStreamRequirements.SdesRtpStreamIdLocalDirection;

			_SdesRepairedRtpStreamIdPolicy = mediaStreamRequirements.SdesRepairedRtpStreamIdPolicy;
			_SdesRepairedRtpStreamIdLocalDirection = mediaStreamRequirements.SdesRepairedRtpStreamIdLocalDirection;
		}

		/// <summary>
		/// Processes an SDP RtpMediaDescription that may be used as an offer or answer.
		/// </summary>
		/// <param name="mediaRequirements">Requirements for this media description.</param>
		/// <param name="sdpMessage">Message containing a media description to process.</param>
		/// <param name="index">Index of media description to process.</param>
		/// <param name="isLocalDescription">Whether or not the given message is a local description.</param>
		/// <param name="isRenegotiation">Whether this is a renegotiation or an initial negotiation.</param>
		/// <param name="isOffer">Whether or not this will be an SDP offer.</param>
		/// <returns>Returns an error or null if successful.</returns>
		public override Error ProcessSdpMediaDescription(MediaDescriptionRequirementsBase mediaRequirements, Sdp.Message sdpMessage, int index, bool isLocalDescription, bool isRenegotiation, bool isOffer)
		{
			// Same cast as in CreateSdpMediaDescription; a requirements object of another type
			// throws.
			MediaStreamMediaDescriptionRequirements<TFormat> mediaStreamRequirements = (MediaStreamMediaDescriptionRequirements<TFormat>)(object)mediaRequirements;

			ExtractPropertiesFromRequirements(mediaStreamRequirements);

			// A base class error stops processing before any state beyond the extracted policies
			// changes.
			Error error = base.ProcessSdpMediaDescription(mediaRequirements, sdpMessage, index, isLocalDescription, isRenegotiation, isOffer);
			if (error != null)
			{
				return error;
			}

			Sdp.MediaDescription webrtcMediaDescription = sdpMessage.MediaDescriptions[index];

			// The direction is taken from the media section, then from the session level, then
			// defaults to SendReceive, so streamDirection is never Unset below.
			StreamDirection streamDirection = webrtcMediaDescription.StreamDirection;

			if (streamDirection == StreamDirection.Unset)
			{
				streamDirection = sdpMessage.GetSessionLevelDirection();
			}

			if (streamDirection == StreamDirection.Unset)
			{
				// When no direction attribute is present, fall back to send-receive.

				streamDirection = StreamDirection.SendReceive;
			}

			// When a remote description is processed before any local section was created, the
			// registry is created here with the described direction.
			if (RtpHeaderExtensionRegistry == null)
			{
				RtpHeaderExtensionRegistry = CreateRtpHeaderRegistry(streamDirection);
			}

			// Its result is always true and is not used.
			UpdateRtpHeaderExtensionRegistry(sdpMessage, webrtcMediaDescription, isLocalDescription, isOffer, isRenegotiation, streamDirection);

			// Media-level rtcp-mux is checked first; session-level support also counts.
			bool remoteHasSupport = webrtcMediaDescription.RtcpMultiplexingSupported;

			if (!remoteHasSupport)
			{
				remoteHasSupport = sdpMessage.GetSessionLevelRtcpMultiplexingSupport();
			}

			// Unlike in CreateSdpMediaDescription, the previous value is discarded: the
			// requirement and this description's rtcp-mux support decide alone.
			this.MultiplexingSupported = mediaStreamRequirements.MultiplexingSupported;
			this.MultiplexingSupported &= remoteHasSupport;

			if (isLocalDescription)
			{
				// A changed direction in an applied local description is adopted, and for answers
				// it is also logged.
				if (streamDirection != this.LocalDirection)
				{
					if (!isOffer)
					{
						MediaStreamMediaDescriptionManager<TFormat>._log.Debug("Stream direction was modified in local SDP description. This action may have unintended consequences. Use Stream.ChangeDirection() instead.");
					}

					this.LocalDirection = streamDirection;
				}

				EncodingInfo[] sendEncodings = mediaStreamRequirements.SendEncodings;
				EncodingInfo[] receiveEncodings = mediaStreamRequirements.ReceiveEncodings;

				// The stream IDs must be assigned before the lists below are cleared and rebuilt,
				// because the send and receive encodings carry the IDs used by
				// ProcessSendEncodings and ProcessReceiveEncodings.
				error = SetRtpStreamIds(sendEncodings, receiveEncodings, isRenegotiation, isOffer);

				if (error != null)
				{
					return error;
				}

				// Cleared only after SetRtpStreamIds succeeds, so an error there leaves the
				// previous local lists intact.
				_LocalSynchronizationSources.Clear();
				_LocalSendRtpStreamIds.Clear();
				_LocalReceiveRtpStreamIds.Clear();

				// A null encodings array skips that side. The two helpers write ssrc, rid and
				// simulcast lines into the description itself.
				if (sendEncodings != null)
				{
					error = ProcessSendEncodings(sendEncodings, webrtcMediaDescription, isOffer, mediaStreamRequirements);
					if (error != null)
					{
						return error;
					}
				}

				if (receiveEncodings != null)
				{
					error = ProcessReceiveEncodings(receiveEncodings, webrtcMediaDescription, isOffer, mediaStreamRequirements);
					if (error != null)
					{
						return error;
					}
				}

				// The local lists are rebuilt from the section as modified above: every SSRC that
				// has a cname line, and every send and receive rid.
				foreach (Sdp.Rtp.SsrcAttribute attribute in webrtcMediaDescription.GetSsrcAttributes(Sdp.Rtp.SsrcAttributeName.CName))
				{
					_LocalSynchronizationSources.Add(attribute.SynchronizationSource);
				}

				foreach (Sdp.Rtp.RidAttribute attribute in webrtcMediaDescription.GetRidAttributes(Sdp.Rtp.RidDirection.Send))
				{
					_LocalSendRtpStreamIds.Add(attribute.Id);
				}

				foreach (Sdp.Rtp.RidAttribute attribute in webrtcMediaDescription.GetRidAttributes(Sdp.Rtp.RidDirection.Receive))
				{
					_LocalReceiveRtpStreamIds.Add(attribute.Id);
				}
			}
			else
			{
				// For a remote description, the remote direction always takes the resolved value.
				this.RemoteDirection = streamDirection;

				// An m-line profile without RTCP feedback makes later local offers use a
				// non-feedback profile.
				_RemoteSupportsRtcpFeedback = Sdp.Rtp.Media.SupportsRtcpBasedFeedback(webrtcMediaDescription.Media.TransportProtocol);

				// Try to find SSRC.
				Sdp.Rtp.SsrcAttribute[] ssrcAttributes = webrtcMediaDescription.GetSsrcAttributes();

				// Cleared even when the section has no ssrc lines, so such a section leaves the
				// list empty.
				_RemoteSynchronizationSources.Clear();

				if (ssrcAttributes.Length > 0)
				{
					// First get standard SSRCs.

					foreach (Sdp.Rtp.SsrcAttribute ssrcAttribute in ssrcAttributes)
					{
						// Only cname lines are used to collect remote SSRCs.
						if (ssrcAttribute.Name == Sdp.Rtp.SsrcAttributeName.CName)
						{
							_RemoteSynchronizationSources.Add(ssrcAttribute.SynchronizationSource);
						}
					}

					// Identify proprietary parameters.

					foreach (Sdp.Rtp.SsrcAttribute ssrcAttribute in ssrcAttributes)
					{
						if (ssrcAttribute.Name == Sdp.Rtp.SsrcAttributeName.MediaStreamLabel)
						{
							this.RemoteDescriptionMediaId = ssrcAttribute.Value;
						}
						else if (ssrcAttribute.Name == Sdp.Rtp.SsrcAttributeName.Label)
						{
							this.RemoteDescriptionTrackId = ssrcAttribute.Value;
						}
					}

					// Parse out WebRTC MSID if found.

					foreach (Sdp.Rtp.SsrcAttribute ssrcAttribute in ssrcAttributes)
					{
						if (ssrcAttribute.Value != null)
						{
							// msid is read last, so it overrides mslabel and label. Example: the
							// value "streamA trackB" gives media id streamA and track id trackB; a
							// single word sets only the media id.
							if (ssrcAttribute.Name == Sdp.Rtp.SsrcAttributeName.MediaStreamId)
							{
								string[] chunks = ssrcAttribute.Value.Split(new char[] { ' ' });

								if (chunks.Length > 0)
								{
									this.RemoteDescriptionMediaId = chunks[0];
								}

								if (chunks.Length > 1)
								{
									this.RemoteDescriptionTrackId = chunks[1];
								}
							}
						}
					}
				}


				// The remote RID lists are replaced. SetRtpStreamIds later reads
				// RemoteReceiveRtpStreamIds when building an initial answer.
				_RemoteSendRtpStreamIds.Clear();

				foreach (Sdp.Rtp.RidAttribute attribute in webrtcMediaDescription.GetRidAttributes(Sdp.Rtp.RidDirection.Send))
				{
					_RemoteSendRtpStreamIds.Add(attribute.Id);
				}

				_RemoteReceiveRtpStreamIds.Clear();

				foreach (Sdp.Rtp.RidAttribute attribute in webrtcMediaDescription.GetRidAttributes(Sdp.Rtp.RidDirection.Receive))
				{
					_RemoteReceiveRtpStreamIds.Add(attribute.Id);
				}

				// -1 marks that no positive TIAS line was found.
				this.RemoteBandwidth = -1;

				foreach (Sdp.Bandwidth bandWidth in webrtcMediaDescription.Bandwidths)
				{
					// The type is matched case-insensitively by upper-casing; AS and other types
					// are ignored. Example: b=TIAS:2000000 gives 2000, and any part below 1000 is
					// dropped.
					if (bandWidth.BandwidthType.ToUpper() == "TIAS")
					{
						// Use the first positive TIAS value (in kbps).

						if (bandWidth.Value > 0)
						{
							this.RemoteBandwidth = (int)(bandWidth.Value / 1000);
							break;
						}
					}
				}
			}

			// For a local answer, feedback lines and FEC formats not supported by both sides are
			// stripped from the section. For a remote description, the attributes only set remote
			// support flags. Local offers are left as created.
			foreach (Sdp.Rtp.MapAttribute remoteMediaFormatAttribute in webrtcMediaDescription.GetRtpMapAttributes())
			{
				if (isLocalDescription)
				{
					if (!isOffer)
					{
						// These checks use the enabled flags from the previous call. For an
						// answer, those were computed while processing the remote offer.
						if (!this.RemoteSupportsNackPli || !this.NackPliEnabled)
						{
							// Remove RTCP confirmation for this format if not supported

							Sdp.Rtcp.FeedbackAttribute relatedRtcpFeedbackAttribute = remoteMediaFormatAttribute.GetRelatedNackPliFeedbackAttribute();

							if (relatedRtcpFeedbackAttribute != null)
							{
								remoteMediaFormatAttribute.RemoveRelatedRtcpFeedbackAttribute(relatedRtcpFeedbackAttribute);
							}
						}

						if (!this.RemoteSupportsNack || !this.NackEnabled)
						{
							// Remove RTCP confirmation for this format if not supported

							Sdp.Rtcp.FeedbackAttribute relatedRtcpFeedbackAttribute = remoteMediaFormatAttribute.GetRelatedNackFeedbackAttribute();

							if (relatedRtcpFeedbackAttribute != null)
							{
								remoteMediaFormatAttribute.RemoveRelatedRtcpFeedbackAttribute(relatedRtcpFeedbackAttribute);
							}
						}

						if (!this.RemoteSupportsCcmFir || !this.CcmFirEnabled)
						{
							// Remove RTCP confirmation for this format if not supported

							Sdp.Rtcp.FeedbackAttribute relatedRtcpFeedbackAttribute = remoteMediaFormatAttribute.GetRelatedCcmFirFeedbackAttribute();

							if (relatedRtcpFeedbackAttribute != null)
							{
								remoteMediaFormatAttribute.RemoveRelatedRtcpFeedbackAttribute(relatedRtcpFeedbackAttribute);
							}
						}

						if (!this.RemoteSupportsCcmLrr || !this.CcmLrrEnabled)
						{
							// Remove RTCP confirmation for this format if not supported

							Sdp.Rtcp.FeedbackAttribute relatedRtcpFeedbackAttribute = remoteMediaFormatAttribute.GetRelatedCcmLrrFeedbackAttribute();

							if (relatedRtcpFeedbackAttribute != null)
							{
								remoteMediaFormatAttribute.RemoveRelatedRtcpFeedbackAttribute(relatedRtcpFeedbackAttribute);
							}
						}

						// RED and ULPFEC rtpmap entries are removed from the section entirely, not
						// just their feedback lines.
						if (!this.RemoteSupportsRedFec || !this.RedFecEnabled)
						{
							// Remove RED for this format if not supported

							if (FormatIsFec(remoteMediaFormatAttribute.FormatName))
							{
								webrtcMediaDescription.RemoveMediaAttribute(remoteMediaFormatAttribute);
							}
						}

						// REMB is kept only on payload types where the remote peer advertised it,
						// and only while RembEnabled holds.
						if (!this._RemoteSupportedRembPayloadTypes.ContainsKey(remoteMediaFormatAttribute.PayloadType) || !this.RembEnabled)
						{
							// Remove RTCP confirmation for this format if not supported

							Sdp.Rtcp.FeedbackAttribute relatedRtcpFeedbackAttribute = remoteMediaFormatAttribute.GetRelatedRembFeedbackAttribute();

							if (relatedRtcpFeedbackAttribute != null)
							{
								remoteMediaFormatAttribute.RemoveRelatedRtcpFeedbackAttribute(relatedRtcpFeedbackAttribute);
							}
						}
					}
				}
				else
				{
					// Try to get the NACK attribute from the Media Format

					if (remoteMediaFormatAttribute.GetRelatedNackFeedbackAttribute() != null)
					{
						// One format with the attribute is enough to mark support for the whole
						// section. The flag is never reset here, so support seen in one remote
						// description persists.
						this.RemoteSupportsNack = true;
					}

					// Try to get the NACK-PLI attribute from the Media Format

					if (remoteMediaFormatAttribute.GetRelatedNackPliFeedbackAttribute() != null)
					{
						this.RemoteSupportsNackPli = true;
					}

					// Try to get the CCM-FIR attribute from the Media Format

					if (remoteMediaFormatAttribute.GetRelatedCcmFirFeedbackAttribute() != null)
					{
						this.RemoteSupportsCcmFir = true;
					}

					// Try to get the CCM-LRR attribute from the Media Format

					if (remoteMediaFormatAttribute.GetRelatedCcmLrrFeedbackAttribute() != null)
					{
						this.RemoteSupportsCcmLrr = true;
					}

					// Try to get RED from the Media Format
					if (FormatIsFec(remoteMediaFormatAttribute.FormatName))
					{
						this.RemoteSupportsRedFec = true;
					}

					// Try to get the REMB attribute from the Media Format

					if (!this._RemoteSupportedRembPayloadTypes.ContainsKey(remoteMediaFormatAttribute.PayloadType))
					{
						if (remoteMediaFormatAttribute.GetRelatedRembFeedbackAttribute() != null)
						{
							this._RemoteSupportedRembPayloadTypes.Add(remoteMediaFormatAttribute.PayloadType, 0);
						}
					}
				}
			}

			// Runs after the loop above, so the flags set here take effect in the next call rather
			// than in the stripping just done.
			if (mediaStreamRequirements.StreamType == StreamType.Audio)
			{
				// For audio, disable NACK and RED,
				// regardless of for local or remote descriptions.

				this.NackEnabled = false;
				this.RedFecEnabled = false;
			}
			else if (mediaStreamRequirements.StreamType == StreamType.Video)
			{
				// Local offers follow policy only. Every other case also requires the remote peer
				// to have advertised the feature.
				if (isLocalDescription && isOffer)
				{
					// For local offers, the feedback settings are based on the user's requirements.

					this.NackEnabled = mediaStreamRequirements.NackPolicy == NackPolicy.Negotiated;
					this.NackPliEnabled = mediaStreamRequirements.NackPliPolicy == NackPliPolicy.Negotiated;
					this.CcmFirEnabled = mediaStreamRequirements.CcmFirPolicy == CcmFirPolicy.Negotiated;
					this.CcmLrrEnabled = mediaStreamRequirements.CcmLrrPolicy == CcmLrrPolicy.Negotiated;
					this.RedFecEnabled = mediaStreamRequirements.RedFecPolicy == RedFecPolicy.Negotiated;
				}
				else
				{
					// For local answers and remote descriptions, feedback support is dictated by the
					// remote peer's supported flags.

					this.NackEnabled = this.RemoteSupportsNack && mediaStreamRequirements.NackPolicy == NackPolicy.Negotiated;
					this.NackPliEnabled = this.RemoteSupportsNackPli && mediaStreamRequirements.NackPliPolicy == NackPliPolicy.Negotiated;
					this.CcmFirEnabled = this.RemoteSupportsCcmFir && mediaStreamRequirements.CcmFirPolicy == CcmFirPolicy.Negotiated;
					this.CcmLrrEnabled = this.RemoteSupportsCcmLrr && mediaStreamRequirements.CcmLrrPolicy == CcmLrrPolicy.Negotiated;
					this.RedFecEnabled = this.RemoteSupportsRedFec && mediaStreamRequirements.RedFecPolicy == RedFecPolicy.Negotiated;
				}
			}

			// error is null here, because every earlier error returned at once.
			return error;
		}

		/// <summary>
		/// Assigns RIDs to encodings before their rid lines are written. An initial answer reuses
		/// the offer's receive RIDs, in order, for its send encodings. An initial offer numbers
		/// receive encodings first and send encodings after. Renegotiations leave existing RIDs
		/// unchanged.
		/// </summary>
		private Error SetRtpStreamIds(EncodingInfo[] sendEncodings, EncodingInfo[] receiveEncodings, bool isRenegotiation, bool isOffer)
		{
			List<string> usedRtpStreamIds = new List<string>();

			if (!isOffer && !isRenegotiation && sendEncodings != null)
			{
				string[] remoteReceiveEncodingRtpStreamIds = this.RemoteReceiveRtpStreamIds;

				if (remoteReceiveEncodingRtpStreamIds.Length > 0)
				{
					// Example: the offer lists receive RIDs a, b and c. Two send encodings get a
					// and b, while four would be rejected with this error.
					if (sendEncodings.Length > this.RemoteReceiveRtpStreamIds.Length)
					{
						return new Error(ErrorCode.LocalDescriptionError, new Exception("Send encoding count in answer must not exceed receive encoding count in offer."));
					}

					for (int i = 0; i < sendEncodings.Length; i++)
					{
						// Overwrites any RID the encoding already had. If the offer listed no
						// receive RIDs, send encodings keep theirs.
						sendEncodings[i].RtpStreamId = remoteReceiveEncodingRtpStreamIds[i];

						usedRtpStreamIds.Add(sendEncodings[i].RtpStreamId);
					}
				}
			}

			if (isOffer && !isRenegotiation)
			{
				// Example: two receive and three send encodings get 0 and 1, then 2, 3 and 4,
				// because the counter is carried across both loops.
				int rtpStreamIndex = 0;

				if (receiveEncodings != null)
				{
					foreach (EncodingInfo receiveEncoding in receiveEncodings)
					{
						receiveEncoding.RtpStreamId = GetRtpStreamId(usedRtpStreamIds, rtpStreamIndex, out rtpStreamIndex);
					}
				}

				if (sendEncodings != null)
				{
					foreach (EncodingInfo sendEncoding in sendEncodings)
					{
						sendEncoding.RtpStreamId = GetRtpStreamId(usedRtpStreamIds, rtpStreamIndex, out rtpStreamIndex);
					}
				}
			}

			return null;
		}

		/// <summary>
		/// Returns the decimal text of the first index, from rtpStreamIndex upward, that is not in
		/// usedRtpStreamIds, and passes the next index out. Example: with 0 and 1 used and a start
		/// of 0, it returns "2" and 3. The used list is not updated here.
		/// </summary>
		private string GetRtpStreamId(List<string> usedRtpStreamIds, int rtpStreamIndex, out int rtpStreamIndexPlus)
		{
			string rtpStreamID;

			do
			{
				rtpStreamID = rtpStreamIndex.ToString();
				rtpStreamIndex++;
			}
			while (usedRtpStreamIds.Contains(rtpStreamID));

			rtpStreamIndexPlus = rtpStreamIndex;

			return rtpStreamID;
		}

		/// <summary>
		/// Keeps at most MaxReceiveEncodings encodings that have a RID (0 or less means no limit)
		/// and writes a receive rid line for each. Example: a limit of 2 with three RID-bearing
		/// encodings keeps the first two and logs a warning for the third. Encodings without a RID
		/// are dropped without a log and do not count toward the limit.
		/// </summary>
		private Error ProcessReceiveEncodings(
			EncodingInfo[] receiveEncodings,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> mediaStreamRequirements)
		{
			List<EncodingInfo> readyReceiveEncodings = new List<EncodingInfo>();

			int receiveEncodingCount = 0;

			foreach (EncodingInfo receiveEncoding in receiveEncodings)
			{
				receiveEncodingCount++;

				if ((mediaStreamRequirements.MaxReceiveEncodings > 0) &&
					(readyReceiveEncodings.Count == mediaStreamRequirements.MaxReceiveEncodings))
				{
					MediaStreamMediaDescriptionManager<TFormat>._log.Warn(string.Format(
						"Discarding receive encoding #{0} ({1}) as it " +
						"exceeds the max receive encodings limit of {2}.",
						receiveEncodingCount.ToString(), receiveEncoding.ToString(),
						mediaStreamRequirements.MaxReceiveEncodings.ToString()));
				}
				else
				{
					if (receiveEncoding.RtpStreamId != null)
					{
						readyReceiveEncodings.Add(receiveEncoding);
					}
				}
			}

			foreach (EncodingInfo readyReceiveEncoding in readyReceiveEncodings)
			{
				if (readyReceiveEncoding.RtpStreamId == null)
				{
					if (isOffer)
					{
						return new Error(ErrorCode.LocalDescriptionError, new Exception("Receive encoding in renegotiated offer is missing RTP stream ID."));
					}
					else
					{
						return new Error(ErrorCode.LocalDescriptionError, new Exception("Receive encoding in answer is missing RTP stream ID."));
					}
				}

				this.AddReceiverRidEncoding(
					readyReceiveEncoding,
					sdpMediaDescription,
					isOffer);
			}

			// A single kept receive encoding gets a rid line but no simulcast line.
			if (readyReceiveEncodings.Count > 1)
			{
				this.AddReceiverRidSimulcast(readyReceiveEncodings.ToArray(), sdpMediaDescription, mediaStreamRequirements.SimulcastDraftVersion);
			}

			return null;
		}

		/// <summary>
		/// Zero encodings add nothing, and one needs no simulcast. More than one is handled
		/// according to the stream's SimulcastMode.
		/// </summary>
		private Error ProcessSendEncodings(
			EncodingInfo[] sendEncodings,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			if (sendEncodings.Length == 0)
			{
				return null;
			}
			else if (sendEncodings.Length == 1)
			{
				return ProcessSingleSendEncoding(sendEncodings[0], sdpMediaDescription, isOffer, requirements);
			}
			else
			{
				return ProcessMultipleSendEncodings(sendEncodings, sdpMediaDescription, isOffer, requirements);
			}
		}

		/// <summary>
		/// A single encoding always gets its SSRC lines and restriction lines. It gets a send rid
		/// line only if a RID was assigned.
		/// </summary>
		private Error ProcessSingleSendEncoding(
			EncodingInfo sendEncoding,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			long ssrc = sendEncoding.SynchronizationSource;

			if (sendEncoding.RtpStreamId != null)
			{
				this.AddSenderRidEncoding(sendEncoding, sdpMediaDescription, isOffer);
			}

			this.AddSenderSynchronizationSource(ssrc, sdpMediaDescription, requirements);
			this.AddSenderSynchronizationSourceEncoding(sendEncoding, sdpMediaDescription);

			return null;
		}

		/// <summary>
		/// More than one send encoding requires simulcast, so Disabled and unrecognized modes
		/// return errors. RtpStreamId mode signals the layers with rid lines; SynchronizationSource
		/// mode uses separate SSRCs grouped by a SIM ssrc-group.
		/// </summary>
		private Error ProcessMultipleSendEncodings(
			EncodingInfo[] sendEncodings,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			SimulcastMode simulcastMode = requirements.SimulcastMode;

			if (simulcastMode == SimulcastMode.Disabled)
			{
				return new Error(
					ErrorCode.LocalDescriptionError,
					new Exception("Multiple send encodings were specified, but the SimulcastMode is Disabled. "
					+ "Choose a different SimulcastMode for the stream or reduce the number "
					+ "of encodings to one."));
			}
			else if (simulcastMode == SimulcastMode.RtpStreamId)
			{
				return this.ProcessRidSimulcast(sendEncodings, sdpMediaDescription, isOffer, requirements);
			}
			else if (simulcastMode == SimulcastMode.SynchronizationSource)
			{
				return this.ProcessSsrcSimulcast(sendEncodings, sdpMediaDescription, isOffer, requirements);
			}
			else
			{
				return new Error(
					ErrorCode.LocalDescriptionError,
					new Exception(string.Format(
					"Multiple send encodings were specified, but the SimulcastMode '" +
					"{0}' was not recognized.",
					simulcastMode.ToString())));
			}
		}

		/// <summary>
		/// Every encoding must have a RID; the first one without a RID returns an error after the
		/// rid lines for earlier encodings were added. No ssrc lines are written in this mode, so
		/// the encodings' SSRCs are added to the local list directly.
		/// </summary>
		private Error ProcessRidSimulcast(
			EncodingInfo[] sendEncodings,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			foreach (EncodingInfo sendEncoding in sendEncodings)
			{
				if (sendEncoding.RtpStreamId == null)
				{
					if (isOffer)
					{
						return new Error(ErrorCode.LocalDescriptionError, new Exception("Send encoding in renegotiated offer is missing RTP stream ID."));
					}
					else
					{
						return new Error(ErrorCode.LocalDescriptionError, new Exception("Send encoding in answer is missing RTP stream ID."));
					}
				}

				this.AddSenderRidEncoding(sendEncoding, sdpMediaDescription, isOffer);
			}

			this.AddSenderRidSimulcast(sendEncodings, sdpMediaDescription, requirements.SimulcastDraftVersion);


			foreach (EncodingInfo sendEncoding in sendEncodings)
			{
				_LocalSynchronizationSources.Add(sendEncoding.SynchronizationSource);
			}

			return null;
		}

		/// <summary>
		/// Each encoding gets its own SSRC lines and restriction lines. One SIM group then lists
		/// the SSRCs in encoding order.
		/// </summary>
		private Error ProcessSsrcSimulcast(
			EncodingInfo[] sendEncodings,
			Sdp.MediaDescription sdpMediaDescription,
			bool isOffer,
			MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			long[] synchronizationSources = new long[sendEncodings.Length];

			for (int i = 0; i < sendEncodings.Length; i++)
			{
				EncodingInfo sendEncoding = sendEncodings[i];

				long synchronizationSource = sendEncoding.SynchronizationSource;

				synchronizationSources[i] = synchronizationSource;

				this.AddSenderSynchronizationSource(synchronizationSource, sdpMediaDescription, requirements);
				this.AddSenderSynchronizationSourceEncoding(sendEncoding, sdpMediaDescription);
			}

			this.AddSenderSynchronizationSourceSimulcast(synchronizationSources, sdpMediaDescription);

			return null;
		}

		/// <summary>
		/// Writes four ssrc lines for one SSRC: cname, msid as "mediaId trackId", mslabel and
		/// label. These are the attributes ProcessSdpMediaDescription reads back from a remote
		/// section.
		/// </summary>
		private void AddSenderSynchronizationSource(long synchronizationSource, Sdp.MediaDescription sdpMediaDescription, MediaStreamMediaDescriptionRequirements<TFormat> requirements)
		{
			string cname = requirements.CanonicalName;
			string mediaId = requirements.LocalDescriptionMediaId;
			string trackId = requirements.LocalDescriptionTrackId;

			// Add the standard attributes.
			sdpMediaDescription.AddMediaAttribute(new Sdp.Rtp.SsrcAttribute(synchronizationSource, Sdp.Rtp.SsrcAttributeName.CName, cname));

			// Add the WebRTC MSID.
			sdpMediaDescription.AddMediaAttribute(new Sdp.Rtp.SsrcAttribute(synchronizationSource, Sdp.Rtp.SsrcAttributeName.MediaStreamId, string.Format("{0} {1}", mediaId, trackId)));

			// Add proprietary attributes for compatibility.
			sdpMediaDescription.AddMediaAttribute(new Sdp.Rtp.SsrcAttribute(synchronizationSource, Sdp.Rtp.SsrcAttributeName.MediaStreamLabel, mediaId));
			sdpMediaDescription.AddMediaAttribute(new Sdp.Rtp.SsrcAttribute(synchronizationSource, Sdp.Rtp.SsrcAttributeName.Label, trackId));
		}

		/// <summary>
		/// Copies the encoding's prepared ssrc attributes into the section unchanged.
		/// </summary>
		private void AddSenderSynchronizationSourceEncoding(EncodingInfo sendEncoding, Sdp.MediaDescription sdpMediaDescription)
		{
			foreach (Sdp.Rtp.SsrcAttribute sdpSsrcRestrictionAttribute in sendEncoding.SdpSsrcRestrictionAttributes)
			{
				sdpMediaDescription.AddMediaAttribute(sdpSsrcRestrictionAttribute);
			}
		}

		private void AddSenderSynchronizationSourceSimulcast(long[] synchronizationSources, Sdp.MediaDescription sdpMediaDescription)
		{
			sdpMediaDescription.AddMediaAttribute(new Sdp.Rtp.SsrcGroupAttribute("SIM", synchronizationSources));
		}

		private void AddSenderRidEncoding(EncodingInfo sendEncoding, Sdp.MediaDescription sdpMediaDescription, bool isOffer)
		{
			AddRidEncoding(sendEncoding, sdpMediaDescription, Sdp.Rtp.RidDirection.Send, isOffer);
		}

		private void AddSenderRidSimulcast(EncodingInfo[] sendEncodings, Sdp.MediaDescription sdpMediaDescription, int draftVersion)
		{
			AddRidSimulcast(sendEncodings, sdpMediaDescription, Sdp.Rtp.SimulcastDirection.Send, draftVersion);
		}

		private void AddReceiverRidEncoding(EncodingInfo receiveEncoding, Sdp.MediaDescription sdpMediaDescription, bool isOffer)
		{
			AddRidEncoding(receiveEncoding, sdpMediaDescription, Sdp.Rtp.RidDirection.Receive, isOffer);
		}

		private void AddReceiverRidSimulcast(EncodingInfo[] receiveEncodings, Sdp.MediaDescription sdpMediaDescription, int draftVersion)
		{
			AddRidSimulcast(receiveEncodings, sdpMediaDescription, Sdp.Rtp.SimulcastDirection.Receive, draftVersion);
		}

		private void AddRidEncoding(EncodingInfo encoding, Sdp.MediaDescription sdpMediaDescription, string direction, bool isOffer)
		{
			// The rid line, including its direction, is built by the encoding itself.
			sdpMediaDescription.AddMediaAttribute(encoding.ToSdpRidAttribute(direction));
		}

		/// <summary>
		/// Collects each encoding's simulcast stream, in order, into one a=simulcast description
		/// for the given direction. The line is tagged with the stream's configured draft version.
		/// </summary>
		private void AddRidSimulcast(EncodingInfo[] encodings, Sdp.MediaDescription sdpMediaDescription, string direction, int draftVersion)
		{
			Sdp.Rtp.SimulcastStream[] sdpSimulcastStreams = new Sdp.Rtp.SimulcastStream[encodings.Length];

			for (int i = 0; i < encodings.Length; i++)
			{
				sdpSimulcastStreams[i] = encodings[i].SdpSimulcastStream;
			}

			sdpMediaDescription.AddMediaAttribute(
				new Sdp.Rtp.SimulcastAttribute(
					new Sdp.Rtp.SimulcastStreamDescription(
						direction,
						sdpSimulcastStreams))
				{
					DraftVersion = draftVersion
				});
		}

		/// <summary>
		/// Turns registry entries into extmap lines that fit the section direction. An entry whose
		/// direction equals the stream's is written as is. On a one-way stream, a SendReceive entry
		/// is narrowed to that way and an entry usable only the other way is dropped. Example: on a
		/// SendReceive stream, a send-only entry keeps its own direction.
		/// </summary>
		private Sdp.Attribute[] ObtainRtpExtMapAttributes(Rtp.HeaderExtensionRegistry registry, StreamDirection streamDirection)
		{
			Rtp.HeaderExtensionRegistryElement[] registryElements = registry.ObtainRegisteredEntries();

			List<Sdp.Attribute> extMapEntries = new List<Sdp.Attribute>();

			foreach (Rtp.HeaderExtensionRegistryElement element in registryElements)
			{
				Sdp.Attribute extMapEntry = null;

				StreamDirection elementDirection = element.Direction;

				if (streamDirection == elementDirection)
				{
					// Local Stream direction is the same as the user's settings for the extension.

					extMapEntry = new Sdp.
                        Rtp.ExtMapAttribute(element.Id, element.Uri, elementDirection);
				}
				else
				{
					// Example: on a receive-only stream, a SendReceive entry becomes receive-only
					// and a send-only entry is skipped.
					if (streamDirection == StreamDirection.ReceiveOnly)
					{
						if (elementDirection == StreamDirection.SendReceive)
						{
							elementDirection = streamDirection;
						}
						else if (elementDirection == StreamDirection.SendOnly)
						{
							// We are receive-only, but we don't support receiving this extension, so skip it.

							elementDirection = StreamDirection.Unset;
						}
					}
					else if (streamDirection == StreamDirection.SendOnly)
					{
						if (elementDirection == StreamDirection.SendReceive)
						{
							elementDirection = streamDirection;
						}
						else if (elementDirection == StreamDirection.ReceiveOnly)
						{
							// We are send-only, but we don't support sending this extension, so skip it.

							elementDirection = StreamDirection.Unset;
						}
					}

					if (elementDirection != StreamDirection.Unset)
					{
						// We want to set the direction, because we want to deviate from the Stream direction. 

						extMapEntry = new Sdp.Rtp.ExtMapAttribute(element.Id, element.Uri, elementDirection);
					}
				}

				// Inactive entries are never written, including one that exactly matched an
				// Inactive stream direction in the first branch.
				if ((extMapEntry != null) && (elementDirection != StreamDirection.Inactive))
				{
					extMapEntries.Add(extMapEntry);
				}
			}

			return extMapEntries.ToArray();
		}

		#endregion

		#endregion
	}

}
