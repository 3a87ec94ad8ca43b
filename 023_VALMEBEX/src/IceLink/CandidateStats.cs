/*
 * Describes one candidate and converts it to and from JSON: its address and port, related address
 * and port, transport and relay protocol, candidate type and priority. The setters are internal.
 * The constructor sets marker defaults: ports -1, and protocols and type Unknown.
 * SerializeProperties writes the enum values as strings from CandidateUtility, and
 * DeserializeProperties maps those strings back, so FromJson rebuilds what ToJson wrote.
 * IsRelayed, IsReflexive and IsHost are computed from Type; they are neither stored nor
 * serialized.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {

	[ComVisible(true)]
	public class CandidateStats : BaseStats, IEquivalent<CandidateStats> {
		
		public string IPAddress {
			get;
			internal set;
		}
		
		public int Port {
			get;
			internal set;
		}
		
		public string RelatedIPAddress {
			get;
			internal set;
		}
		
		public int RelatedPort {
			get;
			internal set;
		}
		
		public ProtocolType Protocol {
			get;
			internal set;
		}

		/// <summary>
		/// A read-only alias that returns RelayProtocol and has no setter of its own.
		/// </summary>
		[Obsolete()]
		public ProtocolType TurnProtocol {
			get { return RelayProtocol; }
		}

		public ProtocolType RelayProtocol {
			get;
			internal set;
		}
		
		public CandidateType Type {
			get;
			internal set;
		}
		
		public long Priority {
			get;
			internal set;
		}

		public bool IsRelayed {
			get { return Type == CandidateType.Relayed; }
		}

		/// <summary>
		/// True for both server-reflexive and peer-reflexive candidates.
		/// </summary>
		public bool IsReflexive {
			get { return Type == CandidateType.ServerReflexive || Type == CandidateType.PeerReflexive; }
		}

		public bool IsHost {
			get { return Type == CandidateType.Host; }
		}

		/// <summary>
		/// Ports start at -1 rather than 0, so an unset port is still serialized, because
		/// SerializeProperties skips only 0.
		/// </summary>
		public CandidateStats() {
			this.Port = -1;
			this.RelatedPort = -1;
			this.Protocol = ProtocolType.Unknown;
			this.RelayProtocol = ProtocolType.Unknown;
			this.Type = CandidateType.Unknown;
		}
		
		public string ToJson() {
			return CandidateStats.ToJson(this);
		}
		
		public static string ToJson(CandidateStats candidate) {
			return JsonSerializer.SerializeObject(candidate, (obj, jsonObject) => {
				obj.SerializeProperties(jsonObject);
			});
		}
		
		public static CandidateStats FromJson(string candidateJson) {
			return JsonSerializer.DeserializeObject<CandidateStats>(candidateJson, () => {
				return new CandidateStats();
			}, (obj, key, valueJson) => {
				obj.DeserializeProperties(key, valueJson);
			});
		}
		
		public static string ToJsonArray(CandidateStats[] candidates) {
			return JsonSerializer.SerializeObjectArray(candidates, (item) => {
				return CandidateStats.ToJson(item);
			});
		}
		
		public static CandidateStats[] FromJsonArray(string candidatesJson) {
			var list = JsonSerializer.DeserializeObjectArray(candidatesJson, (itemJson) => {
				return CandidateStats.FromJson(itemJson);
			});
			return (list == null) ? null : list.ToArray();
		}
		
		protected override void SerializeProperties(Dictionary<string, string> jsonObject) {
			base.SerializeProperties(jsonObject);

			if (this.IPAddress != null) {
				jsonObject["ipAddress"] = JsonSerializer.SerializeString(IPAddress);
			}
			// Only 0 is omitted. A default-constructed instance writes "port": -1. An instance
			// whose Port is 0 omits the key, so FromJson leaves it at the constructor's -1, and
			// the value does not round-trip.
			if (this.Port != default(int)) {
				jsonObject["port"] = JsonSerializer.SerializeInteger(Port);
			}
			if (this.RelatedIPAddress != null) {
				jsonObject["relatedIPAddress"] = JsonSerializer.SerializeString(RelatedIPAddress);
			}
			if (this.RelatedPort != default(int)) {
				jsonObject["relatedPort"] = JsonSerializer.SerializeInteger(RelatedPort);
			}
			jsonObject["protocol"] = JsonSerializer.SerializeString(CandidateUtility.ProtocolTypeToString(Protocol));
			jsonObject["type"] = JsonSerializer.SerializeString(CandidateUtility.TypeToString(Type));
			
			// relayProtocol is written only for Relayed candidates. For other types it is left
			// out, and FromJson leaves it at the constructor's Unknown.
			if (Type == CandidateType.Relayed) {
				jsonObject["relayProtocol"] = JsonSerializer.SerializeString(CandidateUtility.ProtocolTypeToString(RelayProtocol));
			}

			jsonObject["priority"] = JsonSerializer.SerializeLong(Priority);
		}
		
		protected override void DeserializeProperties(string key, string valueJson) {
			base.DeserializeProperties(key, valueJson);

			// Each key is applied on its own, whatever its position. A relayProtocol key is
			// therefore kept even if it comes before "type" or belongs to a non-relayed type.
			switch (key) {
				case "ipAddress":
					this.IPAddress = JsonSerializer.DeserializeString(valueJson);
					break;
				case "port":
					this.Port = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "relayProtocol":
					this.RelayProtocol = CandidateUtility.ProtocolTypeFromString(JsonSerializer.DeserializeString(valueJson));
					break;
				case "relatedIPAddress":
					this.RelatedIPAddress = JsonSerializer.DeserializeString(valueJson);
					break;
				case "relatedPort":
					this.RelatedPort = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "protocol":
					this.Protocol = CandidateUtility.ProtocolTypeFromString(JsonSerializer.DeserializeString(valueJson));
					break;
				case "type":
					this.Type = CandidateUtility.TypeFromString(JsonSerializer.DeserializeString(valueJson));
					break;
				case "priority":
					this.Priority = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				default:
					break;
			}
		}
		
		/// <summary>
		/// Compares the eight stored properties declared here. The Is* flags follow from Type, and
		/// values held by the base class are not compared. A null argument gives false.
		/// </summary>
		public bool IsEquivalent(CandidateStats instance) {
			if (instance == null)
				return false;
			
			return
				instance.IPAddress == this.IPAddress &&
				instance.Port == this.Port &&
				instance.RelayProtocol == this.RelayProtocol &&
				instance.RelatedIPAddress == this.RelatedIPAddress &&
				instance.RelatedPort == this.RelatedPort &&
				instance.Protocol == this.Protocol &&
				instance.Type == this.Type &&
				instance.Priority == this.Priority;
		}
	}
}
