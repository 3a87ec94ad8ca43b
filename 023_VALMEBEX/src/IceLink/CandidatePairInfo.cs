/*
 * Builds a JSON-ready summary of one candidate pair from the current CandidatePairStats snapshot
 * and, if there is one, the previous snapshot, and converts that summary to and from JSON. The
 * internal constructor copies the ids. It fills State, Priority and Nominated directly on the
 * first snapshot and by comparing with the last snapshot after that. SerializeProperties writes
 * only the non-null fields, so a value the comparison left null never reaches the output. The
 * static ToJson and FromJson methods go through the overridden SerializeProperties and
 * DeserializeProperties, and each of those runs the base class handling before its own keys.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	[ComVisible(true)]
	public class CandidatePairInfo : Info {
		
		public string LocalCandidateId {
			get;
			set;
		}
		
		public string RemoteCandidateId {
			get;
			set;
		}
		
		/// <summary>
		/// Holds a state name from CandidateUtility, or null when the state matched the previous
		/// snapshot.
		/// </summary>
		public string State {
			get;
			set;
		}
		
		public long? Priority {
			get;
			set;
		}
		
		public bool? Nominated {
			get;
			set;
		}
		
		public CandidatePairInfo() {
		}
		
		/// <summary>
		/// A null lastStats marks the first report for this pair. stats must be non-null, because
		/// its Id is read first.
		/// </summary>
		internal CandidatePairInfo(CandidatePairStats stats, CandidatePairStats lastStats) {
			this.Id = stats.Id;
			var firstTime = (lastStats == null);

			this.LocalCandidateId = stats.LocalCandidateId;
			this.RemoteCandidateId = stats.RemoteCandidateId;
			// Example: previous Succeeded and current Succeeded gives null, so "state" is left out
			// of the JSON. Previous Waiting and current Succeeded gives "succeeded".
			this.State = (!firstTime && stats.State == lastStats.State) ? null : CandidateUtility.CandidatePairStateToString(stats.State);
			// When a previous snapshot exists, Priority and Nominated are handed to
			// Info.ProcessLong and Info.ProcessBoolean. On the first snapshot the raw values are
			// copied.
			this.Priority = firstTime ? stats.Priority : Info.ProcessLong(stats.Priority, lastStats.Priority);
			this.Nominated = firstTime ? stats.Nominated : Info.ProcessBoolean(stats.Nominated, lastStats.Nominated);
		}
		
		public string ToJson() {
			return CandidatePairInfo.ToJson(this);
		}
		
		public static string ToJson(CandidatePairInfo instance) {
			return JsonSerializer.SerializeObject(instance, (obj, jsonObject) => {
				obj.SerializeProperties(jsonObject);
			});
		}
		
		public static CandidatePairInfo FromJson(string instanceJson) {
			return JsonSerializer.DeserializeObject<CandidatePairInfo>(instanceJson, () => {
				return new CandidatePairInfo();
			}, (obj, key, valueJson) => {
				obj.DeserializeProperties(key, valueJson);
			});
		}
		
		public static string ToJsonArray(CandidatePairInfo[] array) {
			return JsonSerializer.SerializeObjectArray(array, (item) => {
				return CandidatePairInfo.ToJson(item);
			});
		}
		
		public static CandidatePairInfo[] FromJsonArray(string arrayJson) {
			var list = JsonSerializer.DeserializeObjectArray(arrayJson, (itemJson) => {
				return CandidatePairInfo.FromJson(itemJson);
			});
			// A null result from DeserializeObjectArray is returned as null, not as an empty
			// array.
			return (list == null) ? null : list.ToArray();
		}
		
		protected override void SerializeProperties(Dictionary<string, string> jsonObject) {
			base.SerializeProperties(jsonObject);

			if (this.LocalCandidateId != null) {
				jsonObject["localCandidateId"] = JsonSerializer.SerializeString(LocalCandidateId);
			}
			if (this.RemoteCandidateId != null) {
				jsonObject["remoteCandidateId"] = JsonSerializer.SerializeString(RemoteCandidateId);
			}
			if (this.State != null) {
				jsonObject["state"] = JsonSerializer.SerializeString(State);
			}
			if (this.Priority.HasValue) {
				jsonObject["priority"] = JsonSerializer.SerializeLong(Priority);
			}
			if (this.Nominated.HasValue) {
				jsonObject["nominated"] = JsonSerializer.SerializeBoolean(Nominated);
			}
		}
		
		protected override void DeserializeProperties(string key, string valueJson) {
			base.DeserializeProperties(key, valueJson);

			// Keys not listed here are ignored once the base class has seen them.
			switch (key) {
				case "localCandidateId":
					this.LocalCandidateId = JsonSerializer.DeserializeString(valueJson);
					break;
				case "remoteCandidateId":
					this.RemoteCandidateId = JsonSerializer.DeserializeString(valueJson);
					break;
				case "state":
					this.State = JsonSerializer.DeserializeString(valueJson);
					break;
				case "priority":
					this.Priority = JsonSerializer.DeserializeLong(valueJson);
					break;
				case "nominated":
					this.Nominated = JsonSerializer.DeserializeBoolean(valueJson);
					break;
			}
		}
	}
}
