/*
 * Builds local SDP offers and answers from the manager's streams, and records local and remote
 * session descriptions, keeping one shared payload-type registry consistent across them.
 * CreateOffer and CreateAnswer both go through CreateOfferAnswer. It asks each stream for a media
 * description, reorders the sections, and renumbers RTP payload types with SynchronisePayloads
 * against the registry held in _PayloadsByPT, _PayloadsByDescription and
 * _AvailablePayloadsPriority. SetDescription stores incoming descriptions, dropping remote ones
 * whose session id changed or whose version is not newer. It also reseeds the registry from a
 * remote offer, so the answer that follows keeps the remote payload numbers.
 * ProcessSdpMediaDescriptionForStream, an override of the base class hook, gathers remote ICE
 * candidates and records which streams may drop their secondary component under RTCP multiplexing.
 */
using System;
using System.Collections.Generic;
using VALMEBEX.IceLink.Sdp;
using VALMEBEX.IceLink.Sdp.Ice;
using VALMEBEX.IceLink.Sdp.Rtcp;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink
{
	internal class SessionDescriptionManager : SessionDescriptionManagerBase<Stream, AudioStream, VideoStream, DataStream, DataChannel>
	{
		/// <summary>
		/// Streams exposed to the base class through the Streams property; StreamArray copies its
		/// values for the bundle step.
		/// </summary>
		private Dictionary<string, Stream> _Streams = new Dictionary<string, Stream>();
		/// <summary>
		/// Filled only from remote media descriptions in ProcessSdpMediaDescriptionForStream, each
		/// entry keeping the index of the media section it came from; Clear empties it.
		/// </summary>
		private List<Candidate> _RemoteCandidates = new List<Candidate>();
		private List<Pair<Stream, int>> _DisablePrimaryComponents = new List<Pair<Stream, int>>();
		/// <summary>
		/// Streams, with their media index, whose remote peer supports rtcp-mux while the policy is
		/// Negotiated, so their secondary component can be disabled.
		/// </summary>
		private List<Pair<Stream, int>> _DisableSecondaryComponents = new List<Pair<Stream, int>>();

		/// <summary>
		/// Address placed in the Origin of every description this manager builds.
		/// </summary>
		private const string _UnicastOriginIP = "127.0.0.1";

		/// <summary>
		/// Managers generation of the session description and parsing of the remote (received) session description.
		/// </summary>
		public SessionDescriptionManager()
		{
		}

		/// <summary>
		/// Returns a fresh array built from the base class's ordered stream index, so changing it
		/// does not alter the manager.
		/// </summary>
		internal Stream[] StreamsByIndex
		{
			get
			{
				return _StreamIndex.ToArray();
			}
		}

		protected override Stream[] AudioStreams
		{
			get
			{
				return _AudioStreamIndex.ToArray();
			}
		}

		protected override Stream[] VideoStreams
		{
			get
			{
				return _VideoStreamIndex.ToArray();
			}
		}

		protected override Stream[] DataStreams
		{
			get
			{
				return _DataStreamIndex.ToArray();
			}
		}

		protected override Dictionary<string, Stream> Streams
		{
			get
			{
				return _Streams;
			}
		}

		/// <summary>
		/// Builds a new array from the Streams dictionary values, in dictionary enumeration order,
		/// for BundleDescriptionManager.
		/// </summary>
		private Stream[] StreamArray
		{
			get
			{
				var list = new List<Stream>();
				foreach (Stream stream in Streams.Values)
				{
					list.Add(stream);
				}
				return list.ToArray();
			}
		}

		/// <summary>
		/// Whether or not an original offer/answer signalling exchange (applies to SDP)
		/// has been completed.
		/// </summary>
		public bool OriginalSignallingExchangeComplete { get; set; }

		/// <summary>
		/// Stays -1 until the first offer or answer records the id generated by its Origin; that id
		/// is then reused so renegotiations keep the same session id.
		/// </summary>
		private long _LocalSignallingSessionId = -1;
		/// <summary>
		/// Incremented before each description is built, so the first carries version 1 and each
		/// later one is one higher.
		/// </summary>
		private long _LocalSignallingSessionVersion = 0;

		/// <summary>
		/// Payload registry keyed by the payload type as a decimal string; it shares MapAttribute
		/// objects with _PayloadsByDescription, so both views describe the same mapping.
		/// </summary>
		private Dictionary<string, MapAttribute> _PayloadsByPT = new Dictionary<string, MapAttribute>();
		/// <summary>
		/// The same registry keyed by GetAttributeDescription, e.g. "VP8/90000", which lets a
		/// format keep its payload type across descriptions.
		/// </summary>
		private Dictionary<string, MapAttribute> _PayloadsByDescription = new Dictionary<string, MapAttribute>();
		/// <summary>
		/// Payload types still free for reassignment, in preference order; starts empty and is
		/// refilled from CreateDynamicPayloadPriorityQueue whenever the registry is reset.
		/// </summary>
		private int[] _AvailablePayloadsPriority = new int[0];

		public MultiplexPolicy MultiplexPolicy { get; set; }

		public Candidate[] RemoteCandidates
		{
			get
			{
				return _RemoteCandidates.ToArray();
			}
		}

		public Pair<Stream, int>[] DisablePrimaryComponents
		{
			get
			{
				return _DisablePrimaryComponents.ToArray();
			}
		}

		public Pair<Stream, int>[] DisableSecondaryComponents
		{
			get
			{
				return _DisableSecondaryComponents.ToArray();
			}
		}

		/// <summary>
		/// Inserts the stream before the first entry with a larger Index, so the list stays sorted
		/// ascending and equal indexes keep arrival order. Example: indexes [0, 2, 5] plus a stream
		/// with Index 3 gives insertion at position 2, i.e. [0, 2, 3, 5]; an empty list just
		/// receives the stream.
		/// </summary>
		private void InsertInto(List<Stream> list, Stream stream)
		{
			bool inserted = false;
			int i = 0;
			while (!inserted)
			{
				if (i == list.Count)
				{
					list.Add(stream);
					inserted = true;
				}
				else if (list[i].Index > stream.Index)
				{
					list.Insert(i, stream);
					inserted = true;
				}
				else
				{
					i++;
				}
			}
		}

		/// <summary>
		/// Names each stream that has no identification after its type; the counter advances for
		/// every stream, named or not. Example: two audio streams, the first already named and the
		/// second null, give the second "audio1"; a lone unnamed audio stream gets plain "audio".
		/// </summary>
		internal void SetMediaStreamIdentifications(AudioStream[] audioStreams, VideoStream[] videoStreams, DataStream[] dataStreams)
		{
			int i = 0;
			foreach (AudioStream stream in audioStreams)
			{
				if (stream.MediaStreamIdentification == null)
				{
					stream.MediaStreamIdentification = (audioStreams.Length > 1) ? ("audio" + i.ToString()) : "audio";
				}
				i++;
			}
			i = 0;
			foreach (VideoStream stream in videoStreams)
			{
				if (stream.MediaStreamIdentification == null)
				{
					stream.MediaStreamIdentification = (videoStreams.Length > 1) ? ("video" + i.ToString()) : "video";
				}
				i++;
			}
			i = 0;
			foreach (DataStream stream in dataStreams)
			{
				if (stream.MediaStreamIdentification == null)
				{
					stream.MediaStreamIdentification = (dataStreams.Length > 1) ? ("data" + i.ToString()) : "data";
				}
				i++;
			}
		}

		/// <summary>
		/// Sorts each type's streams by Index with InsertInto before the base class parses, so
		/// per-type order follows stream index whatever order the caller passed.
		/// </summary>
		internal Pair<StreamDescription[], object[]> UpdateMediaStreamIdentifications(SessionDescription remoteDescription, AudioStream[] audioStreams, VideoStream[] videoStreams, DataStream[] dataStreams)
		{
			var audioList = new List<Stream>();
			foreach (AudioStream stream in audioStreams)
			{
				InsertInto(audioList, stream);
			}
			var videoList = new List<Stream>();
			foreach (VideoStream stream in videoStreams)
			{
				InsertInto(videoList, stream);
			}
			var dataList = new List<Stream>();
			foreach (DataStream stream in dataStreams)
			{
				InsertInto(dataList, stream);
			}
			return ParseSessionDescriptionForStreamChangesAndUpdateMids(remoteDescription, audioList.ToArray(), videoList.ToArray(), dataList.ToArray());
		}

		/// <summary>
		/// Creates an offer session description.
		/// </summary>
		/// <param name="sessionInfo">Various information about the negotiation.</param>
		/// <param name="promise">A promise of a session description.</param>
		public void CreateOffer(SessionDescriptionRequirements sessionInfo, Promise<SessionDescription> promise)
		{
			CreateOfferAnswer(true, sessionInfo, promise);
		}

		/// <summary>
		/// Creates an answer to a previously offered session description.
		/// </summary>
		/// <param name="sessionInfo">Various information about the negotiation.</param>
		/// <param name="promise">A promise of a session description.</param>
		public void CreateAnswer(SessionDescriptionRequirements sessionInfo, Promise<SessionDescription> promise)
		{
			CreateOfferAnswer(false, sessionInfo, promise);
		}

		/// <summary>
		/// Called by CreateOffer or CreateAnswer to create a session description.
		/// </summary>
		/// <param name="isOffer">Offer or Answer.</param>
		/// <param name="promise">A callback.</param>
		private void CreateOfferAnswer(bool isOffer, SessionDescriptionRequirements sessionInfo, Promise<SessionDescription> promise)
		{
			SessionDescription sd = null;
			Sdp.Message msg = null;
			// Only an offer resets the payload registry; an answer keeps the registry that
			// SetDescription seeded from the remote offer, so its payload types follow the
			// offerer's.
			if (isOffer)
			{
				_PayloadsByPT.Clear();
				_PayloadsByDescription.Clear();
				_AvailablePayloadsPriority = CreateDynamicPayloadPriorityQueue();
			}
			try
			{
				sd = new SessionDescription();
				sd.Type = (isOffer) ? SessionDescriptionType.Offer : SessionDescriptionType.Answer;
				sd.TieBreaker = sessionInfo.TieBreaker;
				sd.Renegotiation = this.OriginalSignallingExchangeComplete;
				var origin = new Origin(_UnicastOriginIP);
				// Example: after two earlier descriptions the counter is 2, so this description
				// gets version 3.
				origin.SessionVersion = ++_LocalSignallingSessionVersion;
				// Before the original exchange completes, each new Origin's session id is
				// remembered; afterwards the remembered id overrides the new one.
				if (this.OriginalSignallingExchangeComplete)
				{
					origin.SessionId = _LocalSignallingSessionId;
				}
				else
				{
					_LocalSignallingSessionId = origin.SessionId;
				}
				// Stored so ProcessSdpMediaDescriptionForStream can later check the remote
				// rtcp-mux support against this policy.
				this.MultiplexPolicy = sessionInfo.MultiplexPolicy;
				msg = new Sdp.Message(origin, "Example Media");
				UpdateTrickleIcePolicy(msg, sessionInfo.TrickleIcePolicy);
				foreach (Stream stream in _StreamIndex)
				{
					// SDES needs a non-application stream with SdesPolicy Negotiated and
					// encryption not Disabled. Before the original exchange an offer may include
					// it even with DTLS. An answer, or any description after the exchange,
					// includes it only when the stream does not use DTLS.
					var enableSdes = (((stream.Type != StreamType.Application) && (stream.SdesPolicy == SdesPolicy.Negotiated) && (stream.EncryptionPolicy != EncryptionPolicy.Disabled)) && ((this.OriginalSignallingExchangeComplete && !stream.UseDtls) || (!this.OriginalSignallingExchangeComplete && (isOffer || !stream.UseDtls))));
					// The result is written back to stream.UseSdes, and this method never turns it
					// back on for later descriptions of the stream.
					var useSdes = stream.UseSdes = (enableSdes && stream.UseSdes);
					MediaDescription desc = stream.CreateSdpMediaDescription(msg, useSdes, isOffer, this.OriginalSignallingExchangeComplete, sessionInfo.BundlePolicy);
					// An empty format list means the stream has no codecs (offer) or none in
					// common with the remote side (answer). The promise is rejected and the method
					// returns without resolving, skipping the remaining streams.
					if (string.IsNullOrEmpty(desc.Media.FormatDescription))
					{
						if (isOffer)
						{
							promise.Reject(new Exception(string.Format("No codecs in {0} stream.", stream.Type.ToString())));
						}
						else
						{
							promise.Reject(new Exception(string.Format("No matching codecs in {0} stream.", stream.Type.ToString())));
						}
						return;
					}
					msg.AddMediaDescription(desc);
				}
				// Payload types are registered first come, first served, so reordering before
				// SynchronisePayloads decides which section keeps a contested payload type.
				SortMediaDescriptions(msg);
				// Offers may renumber conflicting payload types (nosync false), while answers pass
				// nosync true and keep the numbers already written; the returned queue replaces
				// the free list.
				_AvailablePayloadsPriority = SynchronisePayloads(msg, _PayloadsByPT, _PayloadsByDescription, _AvailablePayloadsPriority, !isOffer);
				if (sd != null)
				{
					sd.SdpMessage = msg;
					// The bundle step runs only when the policy is not Disabled, using the current
					// remote description and every stream.
					if (sessionInfo.BundlePolicy != BundlePolicy.Disabled)
					{
						BundleDescriptionManager.UpdateDescription(sd, sessionInfo.BundlePolicy, RemoteDescription, StreamArray);
					}
					promise.Resolve(sd);
				}
			}
			catch (Exception ex)
			{
				// Any exception while building, including from stream or bundle code, rejects the
				// promise instead of propagating.
				promise.Reject(ex);
			}
		}

		/// <summary>
		/// Returns 69 values in preference order: 96–127, then 35–63, then 20–24, then 27, 29 and
		/// 30; SynchronisePayloads takes new payload types from the front.
		/// </summary>
		internal static int[] CreateDynamicPayloadPriorityQueue()
		{
			List<int> arry = new List<int>();
			for (int i = 96; i <= 127; i++)
			{
				arry.Add(i);
			}
			for (int i = 35; i <= 63; i++)
			{
				arry.Add(i);
			}
			for (int i = 20; i <= 24; i++)
			{
				arry.Add(i);
			}
			arry.Add(27);
			arry.Add(29);
			arry.Add(30);
			return Utility.ToIntArray(arry);
		}

		/// <summary>
		/// Returns the strings "1" to "14" in ascending order, the pool from which
		/// SynchroniseRtpHeaderExtensions draws free ids.
		/// </summary>
		internal static String[] CreateRtpheaderExtensionIdPriorityQueue()
		{
			string[] arry = new string[14];
			for (int i = 1; i <= 14; i++)
			{
				arry[i-1] = i.ToString();
			}
			return arry;
		}

		/// <summary>
		/// Works like SynchronisePayloads for extmap attributes, keyed by URI and id string, over a
		/// copy of the free-id queue whose remainder is returned. A known URI with a different id
		/// is moved to its registered id unless nosync. An unknown URI whose id is taken gets the
		/// first free id, gets only a URI mapping under nosync, or is removed when no id is free.
		/// Otherwise both maps record it.
		/// </summary>
		internal static string[] SynchroniseRtpHeaderExtensions(Sdp.Message message, Dictionary<String, String> headerExtensionsByIdToUri, Dictionary<String, String> headerExtensionByUriToId, String[] availableRtpHeaderPriorityQueue, bool nosync)
		{
			List<string> tempAvailableRtpHeaderPriorityQueue = new List<string>();
			foreach (string header in availableRtpHeaderPriorityQueue)
			{
				tempAvailableRtpHeaderPriorityQueue.Add(header);
			}

			//foreach mediadescription
			foreach (MediaDescription media in message.MediaDescriptions)
			{
				// Attributes dropped for lack of a free id are collected here and removed after
				// the whole media section has been scanned.
				List<Sdp.Attribute> attsToRemove = new List<Sdp.Attribute>();
				Sdp.Attribute[] atts = media.GetRtpExtMapAttributes(); 

				foreach (Sdp.Attribute att in atts) //foreach extmap att in media.
				{
					string sidResultByUri = null;
					ExtMapAttribute headerAtt = (ExtMapAttribute)att;
					string headerAttUri = headerAtt.Uri;
					int i = headerAtt.Id;
					string headerAttId = i.ToString();
					String sidResult = null;
					if (headerExtensionByUriToId.TryGetValue(headerAttUri, out sidResultByUri))
					{
						//if sid assigned to this header uri does not match assigned sid.
						if (sidResultByUri != headerAttId)
						{
							if (!nosync)
							{
								Log.Debug(string.Format("RTP Header extension with URI {0} is already registered with id {1}. Updating id from {2} to {1}.", headerAttUri, sidResultByUri, headerAttId));
								//reassign
								headerAtt.Id = ParseAssistant.ParseIntegerValue(sidResultByUri);
							}
							else
							{
								Log.Debug(string.Format("RTP Header extension with URI {0} is already registered with id {1}. Will retain the mapping to {2} to respect remote offer, but this assignment is not efficient.", headerAttUri, sidResultByUri, headerAttId));
							}
						}
					}
					else
					{
						int j = headerAtt.Id;
						string hi = j.ToString();
						if (headerExtensionsByIdToUri.TryGetValue(hi, out sidResult))
						{
							if (tempAvailableRtpHeaderPriorityQueue.Count == 0)
							{
								attsToRemove.Add(att);
								Log.Debug(string.Format("RTP Header extension with URI {0} is already registered with id {1}. RTP Header extension with URI {2} cannot be registered with a new id because all values from the cvalid range 1-14 are in use. Extended range as per RFC 5285 Section 6 has not yet been implemented.", sidResult, hi, headerAttUri));
								continue;
							}
							if (!nosync)
							{
								// Example: with "1" mapped to URI A and free ids ["2", "3"], an
								// incoming URI B using id 1 moves to id 2, leaving ["3"].
								string availableHeader = tempAvailableRtpHeaderPriorityQueue[0];
								tempAvailableRtpHeaderPriorityQueue.RemoveAt(0);
								headerAtt.Id = ParseAssistant.ParseIntegerValue(availableHeader);
								headerExtensionsByIdToUri.Add(availableHeader, headerAttUri);
								headerExtensionByUriToId.Add(headerAttUri, availableHeader);
								Log.Debug(string.Format("RTP Header extension with URI {0} is already registered with id {1}. RTP Header extension with URI {2} has been registered with id {3}.", sidResult, hi, headerAttUri, availableHeader));
							}
							else
							{
								//add to used headers with the assigned id.
								headerExtensionByUriToId.Add(headerAttUri, hi);
								Log.Warn(string.Format("RTP Header extension with URI {0} is already registered with id {1}. RTP Header extension with URI {2} is also registered with the same id. This may have uninteneded consequences.", sidResult, hi, headerAttUri));
							}
						}
						else //not registered, register it.
						{
							// First sighting of both URI and id: record both directions and take
							// the id out of the free list so it is not handed out again.
							headerExtensionsByIdToUri.Add(hi, headerAttUri);
							headerExtensionByUriToId.Add(headerAttUri, hi);
							tempAvailableRtpHeaderPriorityQueue.Remove(hi);
						}
					}
				}

				foreach (Sdp.Attribute attrib in attsToRemove)
				{
					media.RemoveMediaAttribute(attrib);
				}
				attsToRemove.Clear();
			}
			return tempAvailableRtpHeaderPriorityQueue.ToArray();
		}

		/// <summary>
		/// Moves a format from its old payload type to newPT everywhere it appears: the rtpmap, its
		/// linked fmtp and rtcp-fb attributes, and matching tokens in the media line's format list.
		/// Example: "111 0 8" with oldPT 111 and newPT 96 becomes "96 0 8"; tokens are compared
		/// whole, so "1110" is left alone.
		/// </summary>
		internal static void AssignNewPayloadType(MapAttribute attribute, int newPT, Sdp.Media mediaFormatDescription)
		{
			int oldPT = attribute.PayloadType;
			attribute.PayloadType = newPT;
			if (attribute.RelatedFormatParametersAttribute != null)
			{
				attribute.RelatedFormatParametersAttribute.Format = newPT;
			}
			var feedbacks = attribute.RelatedRtcpFeedbackAttributes;
			if (feedbacks != null)
			{
				foreach (FeedbackAttribute fb in feedbacks)
				{
					fb.PayloadType = newPT;
				}
			}
			if (mediaFormatDescription != null && mediaFormatDescription.FormatDescription != null)
			{
				string[] originalFormats = mediaFormatDescription.FormatDescription.Split(' ');
				for (int i = 0, l = originalFormats.Length; i < l; i++)
				{
					if (originalFormats[i] == oldPT.ToString())
					{
						originalFormats[i] = newPT.ToString();
						mediaFormatDescription.FormatDescription = string.Join(" ", originalFormats);
					}
				}
			}
		}

		private static Sdp.Attribute GetRegisteredSdpAttribute(string description, Dictionary<string, MapAttribute> payloadsByDescription, Dictionary<string, CodecInfo> codecInfosByDescription)
		{
			MapAttribute registeredAtt = null;
			if (payloadsByDescription.TryGetValue(description, out registeredAtt))
			{
				return registeredAtt;
			}
			else
			{
				return null;
			}
		}

		/// <summary>
		/// Handles media sections in order, matching rtpmap attributes by their
		/// GetAttributeDescription string against a copy of the free queue, whose remainder is
		/// returned. nosync leaves incoming payload types untouched, as when recording a remote
		/// offer or building an answer.
		/// </summary>
		internal static int[] SynchronisePayloads(Sdp.Message message, Dictionary<String, MapAttribute> payloadsByPT, Dictionary<String, MapAttribute> payloadsByDescription, int[] availablePayloadPriorityQueue, bool nosync)
		{

			List<int> tempAvailablePayloadPriorityQueue = new List<int>();
			foreach (int pt in availablePayloadPriorityQueue)
			{
				tempAvailablePayloadPriorityQueue.Add(pt);
			}

			//foreach mediadescription
			foreach (MediaDescription media in message.MediaDescriptions)
			{
				List<MapAttribute> attsToRemove = new List<MapAttribute>();
				MapAttribute[] atts = media.GetRtpMapAttributes();

				foreach (MapAttribute att in atts) //foreach rtpmap att in media.
				{
					string description = GetAttributeDescription(att);
					MapAttribute registeredAtt = null;

					// A known format keeps its registered payload type: "VP8/90000" registered at
					// 96 but offered at 100 is renumbered to 96 unless nosync.
					if (payloadsByDescription.TryGetValue(description, out registeredAtt)) //if description exists.
					{
						//if PT of description doesn't match registered PT, re-assign.
						if (registeredAtt.PayloadType != att.PayloadType)
						{
							if (!nosync)
							{
								Log.Debug(string.Format("Media Format {0} is already registered with payload type {2}. Updating payload type from {1} to {2}.", description, att.PayloadType.ToString(), registeredAtt.PayloadType.ToString()));
								AssignNewPayloadType(att, registeredAtt.PayloadType, media.Media);
							}
							else
							{
								Log.Debug(string.Format("Media Format {0} is already registered with payload type {2}. Will retain the mapping to {1} to respect remote offer, but this assignment is not efficient.", description, att.PayloadType.ToString(), registeredAtt.PayloadType.ToString()));
							}
						}
					}
					else
					{
						string key = att.PayloadType.ToString();
						// A new format on an already used payload type conflicts with the format
						// registered there.
						if (payloadsByPT.TryGetValue(key, out registeredAtt))
						{
							//already a payload at that PT. Need to re-assign.
							string oldDesc = GetAttributeDescription(registeredAtt);
							// With no free payload type left, the new format's rtpmap is dropped
							// from the media section rather than reusing a taken number.
							if (tempAvailablePayloadPriorityQueue.Count == 0)
							{
								//overwriting reserved PTs is not something we want to do.
								attsToRemove.Add(att);
								Log.Debug(string.Format("Media Format {0} is already registered with payload type {1}. Media Format {2} cannot be registered with a new payload type because the dynamic payload types have been exhausted (are in use for other codecs). Consider decreasing the number of supported formats. Dynamic mapping reserved types of 1,2,9, 64 and 65 as per RFCs 3551 and RFC 5761 is currently not supported. Overriding static payloads types of 0, 3-18, 25, 26, 28 and 31-34 is also currently not supported. Usage of RTCP-specific payload types in the range 66-95 is not currently supported for multiplexed or non-multiplexed connections.", oldDesc, key, description));
								continue;
							}
							// Example: queue [97, 98] with payload type 96 already taken moves
							// this format to 97 and leaves the queue as [98].
							if (!nosync)
							{
								//extract new PT
								int newPT = tempAvailablePayloadPriorityQueue[0];
								string newPTstr = newPT.ToString();
								tempAvailablePayloadPriorityQueue.RemoveAt(0);
								//reassign attribute.
								AssignNewPayloadType(att, newPT, media.Media);
								//set new defaults
								payloadsByPT.Add(newPTstr, att);
								payloadsByDescription.Add(description, att);
								Log.Debug(string.Format("Media Format {0} is already registered with payload type {1}. Media Format {2} has been registered with payload type {3}.", oldDesc, key, description, newPTstr));
							}
							else //don't resolve conflicts, but keep defaults registry up to date.
							{
								// Under nosync the description registry now points at the new
								// format, while the payload type registry still holds the old
								// attribute for this number.
								payloadsByDescription.Remove(oldDesc);
								payloadsByDescription.Add(description, att);
								Log.Debug(string.Format("Media Format {0} is already registered with payload type {1}. Media Format updated to {2}.", oldDesc, key, description));
							}
						}
						else //not registered, register it.
						{
							// First sighting: both registries record the attribute, and its
							// payload type leaves the free queue; Remove does nothing for a number
							// that was never queued, such as 0.
							payloadsByPT.Add(key, att);
							payloadsByDescription.Add(description, att);
							//make sure not to reuse PTs in recieved data as new data is generated.
							tempAvailablePayloadPriorityQueue.Remove(att.PayloadType);
						}
					}
				}
				foreach (MapAttribute attrib in attsToRemove)
				{
					media.RemoveMediaAttribute(attrib);
				}
				attsToRemove.Clear();
			}
			return Utility.ToIntArray(tempAvailablePayloadPriorityQueue);
		}

		/// <summary>
		/// Builds the registry key: name/clockRate, then /FormatParameters if present, then ";" and
		/// the kept fmtp parameters. Example: H264 at 90000 with fmtp
		/// "profile-level-id=42e01f;packetization-mode=1" gives
		/// "H264/90000;packetization-mode=1;profile-level-id=42e01f".
		/// </summary>
		internal static string GetAttributeDescription(MapAttribute attribute)
		{
			string desc = attribute.FormatName + "/" + attribute.ClockRate.ToString();
			if (attribute.FormatParameters != null)
			{
				desc += "/" + attribute.FormatParameters;
			}
			string[] furtherParams = ExtractFormatSpecificParametersFromAttribute(attribute);
			if (furtherParams.Length == 0)
			{
				return desc;
			}
			return desc + ";" + string.Join(";",furtherParams);
		}

		/// <summary>
		/// Empties the remote candidate list and the secondary-component list.
		/// </summary>
		public void Clear()
		{
			_RemoteCandidates.Clear();
			_DisableSecondaryComponents.Clear();
		}

		/// <summary>
		/// Splits the linked fmtp on ';' and keeps parameters per format. H264 keeps only
		/// packetization-mode and profile-level-id, filling defaults when absent and always in that
		/// order. VP9 keeps only profile-id. VP8, Opus, PCMA and PCMU keep none, and any other
		/// format keeps every piece as written. Keys are compared exactly, without trimming spaces.
		/// </summary>
		public static string[] ExtractFormatSpecificParametersFromAttribute(MapAttribute attribute)
		{
			List<string> further_params = new List<string>();
			string[] params_array = new string[0];
			FormatParametersAttribute atts = attribute.RelatedFormatParametersAttribute;
			if (atts != null && atts.FormatSpecificParameters != null)
			{
				params_array = atts.FormatSpecificParameters.Split(';');
			}
			if (attribute.FormatName.Equals(VideoFormat.H264Name, StringComparison.InvariantCultureIgnoreCase))
			{
				//set all values as specified by rfc3984
				string packet = "packetization-mode=0";//default
				string profile = "profile-level-id=42000A";
				foreach (string pair in params_array)
				{
					// Pieces without "=" are skipped, and when a key repeats the last one wins.
					if (!String.IsNullOrEmpty(pair) && pair.IndexOf("=") != -1)
					{
						string[] pairArr = pair.Split('=');
						if (pairArr[0] == "packetization-mode")
						{
							packet = pair;
						}
						else if(pairArr[0] == "profile-level-id")
						{
							profile = pair;
						}
					}
				}
				further_params.Add(packet);
				further_params.Add(profile);
			}
			else if(attribute.FormatName.Equals(VideoFormat.Vp9Name, StringComparison.InvariantCultureIgnoreCase))
			{
				string profile = "profile-id=0";
				foreach (string pair in params_array)
				{
					if (!String.IsNullOrEmpty(pair) && pair.IndexOf("=") != -1)
					{
						if (pair.Split('=')[0] == "profile-id")
						{
							profile = pair;
						}
					}
				}
				further_params.Add(profile);
			}
			else if (attribute.FormatName.Equals(VideoFormat.Vp8Name, StringComparison.InvariantCultureIgnoreCase)
				|| attribute.FormatName.Equals(AudioFormat.OpusName, StringComparison.InvariantCultureIgnoreCase)
				|| attribute.FormatName.Equals(AudioFormat.PcmaName, StringComparison.InvariantCultureIgnoreCase)
				|| attribute.FormatName.Equals(AudioFormat.PcmuName, StringComparison.InvariantCultureIgnoreCase))
			{
				//some formats do not take format specific parameters. discard those here.
			}
			else
			{
				foreach (string par in params_array)
				{
					further_params.Add(par);
				}
			}
			return further_params.ToArray();
		}

		/// <summary>
		/// Acts only on remote descriptions; returning null means the media section was accepted.
		/// </summary>
		protected override Error ProcessSdpMediaDescriptionForStream(Stream stream, MediaDescription sdpMediaDescription, int sdpMediaIndex, bool isLocalDescription, bool isRenegotiation)
		{
			bool hasRtcpMux = sdpMediaDescription.RtcpMultiplexingSupported;

			if (!isLocalDescription)
			{
				Sdp.Attribute[] candidateAtts = sdpMediaDescription.GetCandidateAttributes();
				if (candidateAtts != null)
				{
					foreach (Sdp.Attribute att in candidateAtts)
					{
						CandidateAttribute candidateAtt = (CandidateAttribute)att;
						// Each remote candidate keeps the index of the media section it came from,
						// so it can later be tied to its stream.
						var candidate = new Candidate { SdpMediaIndex = sdpMediaIndex, SdpCandidateAttribute = candidateAtt };
						_RemoteCandidates.Add(candidate);
					}
				}
			}

			if (!isLocalDescription)
			{
				// Application streams are exempt from the rtcp-mux checks; a remote section
				// without rtcp-mux fails negotiation when local policy is Required.
				if ((!isLocalDescription) && (stream.Type != StreamType.Application) && (!hasRtcpMux) && (this.MultiplexPolicy == MultiplexPolicy.Required))
				{
					return new Error(ErrorCode.ConnectionInvalidArchitecture, new Exception("Local policy requires Rtcp component multiplexing, but peer does not support it."));
				}
				// With Negotiated policy and remote rtcp-mux, the stream and its media index are
				// queued so its secondary component can be disabled.
				if ((stream.Type != StreamType.Application) && (hasRtcpMux) && (this.MultiplexPolicy == MultiplexPolicy.Negotiated))
				{
					_DisableSecondaryComponents.Add(new Pair<Stream, int>(stream, sdpMediaIndex));
				}
			}

			return null;
		}

		/// <summary>
		/// Removes every media section and re-adds them through the base class's
		/// AddMediaDescriptions, so the final order is the one that method applies.
		/// </summary>
		private void SortMediaDescriptions(Sdp.Message msg)
		{
			MediaDescription[] mediaDescriptions = msg.MediaDescriptions;
			foreach (MediaDescription mediaDescription in mediaDescriptions)
			{
				msg.RemoveMediaDescription(mediaDescription);
			}
			AddMediaDescriptions(msg, mediaDescriptions);
		}

		private static ILog _log = Log.GetLogger(typeof(SessionDescriptionManager));

		/// <summary>
		/// Retrieves the remote session description.
		/// </summary>
		public SessionDescription RemoteDescription
		{
			get { return _RemoteDescription; }
		}

		/// <summary>
		/// Retrieves the local session description.
		/// </summary>
		public SessionDescription LocalDescription
		{
			get { return _LocalDescription; }
		}

		private SessionDescription _LocalDescription;
		private SessionDescription _RemoteDescription;

		/// <summary>
		/// Records a session description.
		/// </summary>
		/// <param name="description">The session description to record.</param>
		/// <param name="local">true if it's the local description; false if it's the remote description.</param>
		/// <returns>true if a new description was recorded and both descriptions are now set.</returns>
		public bool SetDescription(SessionDescription description, bool local)
		{
			// A local description always replaces the stored one. A remote one is kept only if the
			// stored remote id is unset or unchanged and the new version is strictly higher:
			// stored version 3 rejects 3 and accepts 4.
			bool isNewDesc = false;

			if (local)
			{
				_LocalDescription = description;
				isNewDesc = true;
			}
			else
			{
				long existingSessionId = _RemoteDescription == null ? -1 : _RemoteDescription.SessionId;
				// A description without an SDP message gets id and version -1, which never exceeds
				// an existing or initial version, so it is never stored.
				long newSessionId = description.SdpMessage == null ? -1 : description.SessionId;

				long newSessionVersion = description.SdpMessage == null ? -1 : description.SessionVersion;
				long existingSessionVersion = _RemoteDescription == null ? -1 : _RemoteDescription.SessionVersion;
				if ((existingSessionId != -1) && (existingSessionId != newSessionId))
				{
					_log.Error("SDP session ID changed in remote description. Cannot renegotiate.");
				}
				else if (newSessionVersion > existingSessionVersion)
				{
					_RemoteDescription = description;
					isNewDesc = true;
				}
				else
				{
					_log.Debug(string.Format("Received SDP message with Id {0} and version {1}, but existing remote description has version {2}. Discarding stale received description.", newSessionId.ToString(), newSessionVersion.ToString(), existingSessionVersion.ToString()));
				}
			}

			// Runs whether or not the description was stored: any answer marks the original
			// exchange complete, so later offers and answers become renegotiations.
			if (!description.IsOffer)
			{
				//mark original exchange done. signifies avility to redo sess desc and set new streams without changing more fundamental characteristics.
				this.OriginalSignallingExchangeComplete = true;
			}
			else if (!local)
			{
				//when a remote sd is set, clear the registry.
				//sync existing payloads that have PTs.
				_PayloadsByDescription.Clear();
				// A remote offer resets the payload registry and records its payload types with
				// nosync, so the next CreateAnswer keeps the offerer's numbers.
				_PayloadsByPT.Clear();
				_AvailablePayloadsPriority = CreateDynamicPayloadPriorityQueue();
				_AvailablePayloadsPriority = SynchronisePayloads(description.SdpMessage, _PayloadsByPT, _PayloadsByDescription, _AvailablePayloadsPriority, true);
			}

			// True only when this call stored a description and both local and remote are now set.
			if (isNewDesc && (_LocalDescription != null) && (RemoteDescription != null))
			{
				return true;
			}
			else
			{
				return false;
			}
		}
	}
}
