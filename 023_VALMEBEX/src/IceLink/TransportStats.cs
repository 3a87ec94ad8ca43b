using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Transport-level statistics.
	/// Largely derived from http://www.w3.org/TR/webrtc-stats/.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class TransportStats
		: BaseStats
	{
		/// <summary>
		/// The total bytes sent for this group of SRTP packets. Calculate bitrate by measuring the change in bytesSent.
		/// </summary>
		/// <value>The bytes sent.</value>
		public long BytesSent { get; set; }

		/// <summary>
		/// The total bytes received for this group of SRTP packets. Calculate bitrate by measuring the change in bytesReceived.
		/// </summary>
		/// <value>The bytes received.</value>
		public long BytesReceived { get; set; }

		/// <summary>
		/// RTCP related transport information.
		/// </summary>
		/// <value>The RTCP transport.</value>
		public TransportStats RtcpTransport { get; set; }

		/// <summary>
		/// Local candidate information.
		/// </summary>
		/// <value>The local candidates.</value>
		public CandidateStats[] LocalCandidates { get; set; }

		/// <summary>
		/// Remote candidate information.
		/// </summary>
		/// <value>The remote candidates.</value>
		public CandidateStats[] RemoteCandidates { get; set; }

		/// <summary>
		/// All candidate pair information.
		/// </summary>
		/// <value>The candidate pairs.</value>
		public CandidatePairStats[] CandidatePairs { get; set; }

		/// <summary>
		/// Candidate pair that is selected, or null if there is no candidate pair (in RTP or RTCP) that is the current endpoint pair.
		/// </summary>
		/// <value>The candidate pair.</value>
		public CandidatePairStats ActiveCandidatePair { get; set; }

		/// <summary>
		/// The information about the local certificate. Should be undefined if a local certificate was not used.
		/// </summary>
		/// <value>The local certificate.</value>
		public CertificateStats LocalCertificate { get; set; }

		/// <summary>
		/// The information about the remote certificate. Should be undefined if a remote certificate was not provided.
		/// </summary>
		/// <value>The remote certificate.</value>
		public CertificateStats RemoteCertificate { get; set; }

		/// <summary>
		/// Gets a local candidate from its unique ID.
		/// </summary>
		/// <returns>The local candidate.</returns>
		/// <param name="candidateId">Candidate identifier.</param>
		public CandidateStats GetLocalCandidate(string candidateId)
		{
			// Throws if LocalCandidates is null; the serializer leaves the array unset when the
			// JSON has no "localCandidates" key. The first match by Id wins and null means no
			// match.
			foreach (var candidate in LocalCandidates)
			{
				if (candidate.Id == candidateId)
				{
					return candidate;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets a remote candidate from its unique ID.
		/// </summary>
		/// <returns>The remote candidate.</returns>
		/// <param name="candidateId">Candidate identifier.</param>
		public CandidateStats GetRemoteCandidate(string candidateId)
		{
			// Throws if RemoteCandidates is null, which is the case after FromJson on JSON with no
			// "remoteCandidates" key. Returns the first match by Id, or null.
			foreach (var candidate in RemoteCandidates)
			{
				if (candidate.Id == candidateId)
				{
					return candidate;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets a candidate pair from its unique ID.
		/// </summary>
		/// <returns>The candidate pair.</returns>
		/// <param name="candidatePairId">Candidate pair identifier.</param>
		public CandidatePairStats GetCandidatePair(string candidatePairId)
		{
			// Throws if CandidatePairs is null. The first pair whose Id matches is returned, or
			// null if none does.
			foreach (var candidate in CandidatePairs)
			{
				if (candidate.Id == candidatePairId)
				{
					return candidate;
				}
			}
			return null;
		}

		/// <summary>
		/// Gets a value indicating whether or not the selected candidate used TURN.
		/// </summary>
		/// <value><c>true</c> if relayed; otherwise, <c>false</c>.</value>
		public bool IsRelayed
		{
			get
			{
				// Only the active pair counts, not every pair in CandidatePairs.
				var candidatePair = ActiveCandidatePair;
				if (candidatePair == null) return false;
				// The pair holds candidate IDs, not objects, so both ends are resolved through the
				// candidate arrays; an ID with no match is treated as not relayed rather than
				// failing.
				var localCandidate = GetLocalCandidate(candidatePair.LocalCandidateId);
				var remoteCandidate = GetRemoteCandidate(candidatePair.RemoteCandidateId);
				// Either end being relayed is enough, so a relayed remote with a host local still
				// reports true.
				return (localCandidate != null && localCandidate.IsRelayed) || (remoteCandidate != null && remoteCandidate.IsRelayed);
			}
		}

		/// <summary>
		/// Gets a value indicating whether or not the selected candidate used a STUN binding address.
		/// </summary>
		/// <value><c>true</c> if reflexive; otherwise, <c>false</c>.</value>
		public bool IsReflexive
		{
			get
			{
				var candidatePair = ActiveCandidatePair;
				if (candidatePair == null) return false;
				var localCandidate = GetLocalCandidate(candidatePair.LocalCandidateId);
				var remoteCandidate = GetRemoteCandidate(candidatePair.RemoteCandidateId);
				// Like IsRelayed, either end being reflexive makes this true, so IsRelayed,
				// IsReflexive and IsHost can be true together.
				return (localCandidate != null && localCandidate.IsReflexive) || (remoteCandidate != null && remoteCandidate.IsReflexive);
			}
		}

		/// <summary>
		/// Gets a value indicating whether or not the selected candidate used a local network interface address (meaning a peer-to-peer candidate).
		/// </summary>
		/// <value><c>true</c> if host; otherwise, <c>false</c>.</value>
		public bool IsHost
		{
			get
			{
				var candidatePair = ActiveCandidatePair;
				if (candidatePair == null) return false;
				var localCandidate = GetLocalCandidate(candidatePair.LocalCandidateId);
				var remoteCandidate = GetRemoteCandidate(candidatePair.RemoteCandidateId);
				// True if either end is a host candidate, even when the other end is relayed or
				// reflexive.
				return (localCandidate != null && localCandidate.IsHost) || (remoteCandidate != null && remoteCandidate.IsHost);
			}
		}

		/// <summary>
		/// Converts the object to a JSON representation.
		/// </summary>
		/// <returns>Object as JSON.</returns>
		public string ToJson()
		{
			return VALMEBEX.IceLink.TransportStats.ToJson(this);
		}

		/// <summary>
		/// Serializes an object to JSON.
		/// </summary>
		/// <param name="transport">The object to serialize.</param>
		/// <returns>The object as JSON.</returns>
		public static string ToJson(TransportStats transport)
		{
			// The callback runs SerializeProperties, so base properties are written first and this
			// class adds its own keys.
			return VALMEBEX.IceLink.JsonSerializer.SerializeObject<VALMEBEX.IceLink.TransportStats>(transport, (obj, jsonObject) =>
			{
				obj.SerializeProperties(jsonObject);
			});
		}

		/// <summary>
		/// Deserializes an object from JSON.
		/// </summary>
		/// <param name="transportJson">The JSON to deserialize.</param>
		/// <returns>The object.</returns>
		public static TransportStats FromJson(string transportJson)
		{
			return VALMEBEX.IceLink.JsonSerializer.DeserializeObject<VALMEBEX.IceLink.TransportStats>(transportJson, () =>
			{
				// The factory gives the deserializer an empty instance, and each JSON key then
				// fills it through DeserializeProperties.
				return new VALMEBEX.IceLink.TransportStats();
			}, (obj, key, valueJson) =>
			{
				obj.DeserializeProperties(key, valueJson);
			});
		}

		/// <summary>
		/// Serializes properties to a JSON object.
		/// </summary>
		/// <param name="jsonObject">The JSON object.</param>
		protected override void SerializeProperties(Dictionary<string, string> jsonObject)
		{
			// Base properties go in first so that the keys added below replace any base key with
			// the same name.
			base.SerializeProperties(jsonObject);

			jsonObject["bytesSent"] = VALMEBEX.IceLink.JsonSerializer.SerializeLong(BytesSent);
			jsonObject["bytesReceived"] = VALMEBEX.IceLink.JsonSerializer.SerializeLong(BytesReceived);
			// Null members are left out rather than written as JSON null, so FromJson leaves them
			// null. The RTCP transport nests the same TransportStats shape, one level per object.
			if (RtcpTransport != null) jsonObject["rtcpTransport"] = ToJson(RtcpTransport);
			if (LocalCandidates != null) jsonObject["localCandidates"] = CandidateStats.ToJsonArray(LocalCandidates);
			if (RemoteCandidates != null) jsonObject["remoteCandidates"] = CandidateStats.ToJsonArray(RemoteCandidates);
			if (CandidatePairs != null) jsonObject["candidatePairs"] = CandidatePairStats.ToJsonArray(CandidatePairs);
			if (ActiveCandidatePair != null) jsonObject["activeCandidatePair"] = CandidatePairStats.ToJson(ActiveCandidatePair);
			if (LocalCertificate != null) jsonObject["localCertificate"] = CertificateStats.ToJson(LocalCertificate);
			if (RemoteCertificate != null) jsonObject["remoteCertificate"] = CertificateStats.ToJson(RemoteCertificate);
		}

		/// <summary>
		/// Deserializes the properties from a JSON object.
		/// </summary>
		/// <param name="key">The JSON property name.</param>
		/// <param name="valueJson">The JSON property value.</param>
		protected override void DeserializeProperties(string key, string valueJson)
		{
			// The base sees every key first; keys not listed below are left to it and ignored
			// here.
			base.DeserializeProperties(key, valueJson);

			switch (key)
			{
				// The value is read as a long; .Value throws if the JSON
				// value is null or not a number.
				case "bytesSent": BytesSent = VALMEBEX.IceLink.JsonSerializer.DeserializeLong(valueJson).Value; break;
				case "bytesReceived": BytesReceived = VALMEBEX.IceLink.JsonSerializer.DeserializeLong(valueJson).Value; break;
				// This recurses for the nested RTCP transport object.
				case "rtcpTransport": RtcpTransport = FromJson(valueJson); break;
				case "localCandidates": LocalCandidates = CandidateStats.FromJsonArray(valueJson); break;
				case "remoteCandidates": RemoteCandidates = CandidateStats.FromJsonArray(valueJson); break;
				case "candidatePairs": CandidatePairs = CandidatePairStats.FromJsonArray(valueJson); break;
				case "activeCandidatePair": ActiveCandidatePair = CandidatePairStats.FromJson(valueJson); break;
				case "localCertificate": LocalCertificate = CertificateStats.FromJson(valueJson); break;
				case "remoteCertificate": RemoteCertificate = CertificateStats.FromJson(valueJson); break;
			}
		}
	}
}
