/*
 * Holds one snapshot of a candidate pair: its ids, state, priority and nomination, its request,
 * response and consent counts, and its round-trip times. It converts that snapshot to and from
 * JSON. The setters are internal, so outside code only reads the values. FromJson fills a fresh
 * instance by passing it one key at a time to DeserializeProperties. Serialization writes every
 * numeric and boolean field, even a zero, and omits only the three id strings when they are null.
 * IsEquivalent compares two snapshots field by field. CandidatePairInfo takes a current and a
 * previous snapshot so it can report changes.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	[ComVisible(true)]
	public class CandidatePairStats : BaseStats, IEquivalent<CandidatePairStats> {
		
		public string TransportId {
			get;
			internal set;
		}
		
		public string LocalCandidateId {
			get;
			internal set;
		}
		
		public string RemoteCandidateId {
			get;
			internal set;
		}
		
		public CandidatePairState State {
			get;
			internal set;
		}
		
		public long Priority {
			get;
			internal set;
		}
		
		public bool Nominated {
			get;
			internal set;
		}
		
		public long BytesSent {
			get;
			internal set;
		}
		
		public long BytesReceived {
			get;
			internal set;
		}
		
		public long RequestsSent {
			get;
			internal set;
		}
		
		public long RequestsReceived {
			get;
			internal set;
		}
		
		public long ResponsesSent {
			get;
			internal set;
		}
		
		public long ResponsesReceived {
			get;
			internal set;
		}
		
		public long ConsentRequestsSent {
			get;
			internal set;
		}
		
		public long ConsentRequestsReceived {
			get;
			internal set;
		}
		
		public long ConsentResponsesSent {
			get;
			internal set;
		}
		
		public long ConsentResponsesReceived {
			get;
			internal set;
		}
		
		public int TotalRoundTripTime {
			get;
			internal set;
		}
		
		public int CurrentRoundTripTime {
			get;
			internal set;
		}
		
		/// <summary>
		/// A new pair starts in New. CandidatePairStateFromString also yields New for an
		/// unrecognized string, so a missing or unknown "state" key leaves the pair at New.
		/// </summary>
		public CandidatePairStats() {
			this.State = CandidatePairState.New;
		}
		
		public string ToJson() {
			return CandidatePairStats.ToJson(this);
		}
		
		public static string ToJson(CandidatePairStats candidatePair) {
			return JsonSerializer.SerializeObject(candidatePair, (obj, jsonObject) => {
				obj.SerializeProperties(jsonObject);
			});
		}
		
		public static CandidatePairStats FromJson(string candidatePairJson) {
			return JsonSerializer.DeserializeObject<CandidatePairStats>(candidatePairJson, () => {
				return new CandidatePairStats();
			}, (obj, key, valueJson) => {
				obj.DeserializeProperties(key, valueJson);
			});
		}
		
		public static string ToJsonArray(CandidatePairStats[] candidatePairs) {
			return JsonSerializer.SerializeObjectArray(candidatePairs, (item) => {
				return CandidatePairStats.ToJson(item);
			});
		}
		
		/// <summary>
		/// A null result from DeserializeObjectArray is passed through as null, not turned into an
		/// empty array.
		/// </summary>
		public static CandidatePairStats[] FromJsonArray(string candidatePairsJson) {
			var list = JsonSerializer.DeserializeObjectArray(candidatePairsJson, (itemJson) => {
				return CandidatePairStats.FromJson(itemJson);
			});
			return (list == null) ? null : list.ToArray();
		}
		
		/// <summary>
		/// Base class keys are written first and this type's keys after them. If a key here matched
		/// a base key, this type's value would overwrite the base entry in the dictionary.
		/// </summary>
		protected override void SerializeProperties(Dictionary<string, string> jsonObject) {
			base.SerializeProperties(jsonObject);

			if (this.TransportId != null) {
				jsonObject["transportId"] = JsonSerializer.SerializeString(TransportId);
			}
			if (this.LocalCandidateId != null) {
				jsonObject["localCandidateId"] = JsonSerializer.SerializeString(LocalCandidateId);
			}
			if (this.RemoteCandidateId != null) {
				jsonObject["remoteCandidateId"] = JsonSerializer.SerializeString(RemoteCandidateId);
			}
			// State is written on every snapshot. CandidatePairInfo, by contrast, writes it only
			// when it changed.
			jsonObject["state"] = JsonSerializer.SerializeString(CandidateUtility.CandidatePairStateToString(State));
			// These fields are written unconditionally, so a counter of zero appears as 0 instead
			// of being omitted. FromJson therefore receives every key it needs to rebuild an
			// equivalent object.
			jsonObject["priority"] = JsonSerializer.SerializeLong(Priority);
			jsonObject["nominated"] = JsonSerializer.SerializeBoolean(Nominated);
			jsonObject["bytesSent"] = JsonSerializer.SerializeLong(BytesSent);
			jsonObject["bytesReceived"] = JsonSerializer.SerializeLong(BytesReceived);
			jsonObject["requestsSent"] = JsonSerializer.SerializeLong(RequestsSent);
			jsonObject["requestsReceived"] = JsonSerializer.SerializeLong(RequestsReceived);
			jsonObject["responsesSent"] = JsonSerializer.SerializeLong(ResponsesSent);
			jsonObject["responsesReceived"] = JsonSerializer.SerializeLong(ResponsesReceived);
			jsonObject["consentRequestsSent"] = JsonSerializer.SerializeLong(ConsentRequestsSent);
			jsonObject["consentRequestsReceived"] = JsonSerializer.SerializeLong(ConsentRequestsReceived);
			jsonObject["consentResponsesSent"] = JsonSerializer.SerializeLong(ConsentResponsesSent);
			jsonObject["consentResponsesReceived"] = JsonSerializer.SerializeLong(ConsentResponsesReceived);
			jsonObject["totalRoundTripTime"] = JsonSerializer.SerializeInteger(TotalRoundTripTime);
			jsonObject["currentRoundTripTime"] = JsonSerializer.SerializeInteger(CurrentRoundTripTime);
		}
		
		protected override void DeserializeProperties(string key, string valueJson) {
			base.DeserializeProperties(key, valueJson);

			// Keys not matched here are ignored once the base class has processed them.
			switch (key) {
				case "transportId":
					this.TransportId = JsonSerializer.DeserializeString(valueJson);
					break;
				case "localCandidateId":
					this.LocalCandidateId = JsonSerializer.DeserializeString(valueJson);
					break;
				case "remoteCandidateId":
					this.RemoteCandidateId = JsonSerializer.DeserializeString(valueJson);
					break;
				case "state":
					// An unrecognized state string falls back to New through
					// CandidatePairStateFromString.
					this.State = CandidateUtility.CandidatePairStateFromString(JsonSerializer.DeserializeString(valueJson));
					break;
				case "priority":
					// Each numeric key reads .Value from a nullable result. If the deserializer
					// returns null for the value, .Value throws InvalidOperationException and the
					// property is not set.
					this.Priority = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "nominated":
					this.Nominated = JsonSerializer.DeserializeBoolean(valueJson).Value;
					break;
				case "bytesSent":
					this.BytesSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "bytesReceived":
					this.BytesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "requestsSent":
					this.RequestsSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "requestsReceived":
					this.RequestsReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "responsesSent":
					this.ResponsesSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "responsesReceived":
					this.ResponsesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "consentRequestsSent":
					this.ConsentRequestsSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "consentRequestsReceived":
					this.ConsentRequestsReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "consentResponsesSent":
					this.ConsentResponsesSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "consentResponsesReceived":
					this.ConsentResponsesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "totalRoundTripTime":
					this.TotalRoundTripTime = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "currentRoundTripTime":
					this.CurrentRoundTripTime = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
			}
		}
		
		/// <summary>
		/// Compares all eighteen properties declared here; string ids are compared by content,
		/// since C# string == compares values. The inherited Id is not compared, and a null
		/// argument gives false. Two snapshots that differ in a single counter, such as BytesSent
		/// 1000 against 1200, are not equivalent.
		/// </summary>
		public bool IsEquivalent(CandidatePairStats instance) {
			if (instance == null)
				return false;

			return
				instance.TransportId == this.TransportId &&
				instance.LocalCandidateId == this.LocalCandidateId &&
				instance.RemoteCandidateId == this.RemoteCandidateId &&
				instance.State == this.State &&
				instance.Priority == this.Priority &&
				instance.Nominated == this.Nominated &&
				instance.BytesSent == this.BytesSent &&
				instance.BytesReceived == this.BytesReceived &&
				instance.RequestsSent == this.RequestsSent &&
				instance.RequestsReceived == this.RequestsReceived &&
				instance.ResponsesSent == this.ResponsesSent &&
				instance.ResponsesReceived == this.ResponsesReceived &&
				instance.ConsentRequestsSent == this.ConsentRequestsSent &&
				instance.ConsentRequestsReceived == this.ConsentRequestsReceived &&
				instance.ConsentResponsesSent == this.ConsentResponsesSent &&
				instance.ConsentResponsesReceived == this.ConsentResponsesReceived &&
				instance.TotalRoundTripTime == this.TotalRoundTripTime &&
				instance.CurrentRoundTripTime == this.CurrentRoundTripTime;
		}
	}
}
