/*
 * Builds a JSON-ready summary of a certificate from a CertificateStats snapshot and, if there is
 * one, the previous snapshot, and converts it to and from JSON. On the first snapshot the
 * fingerprint, its algorithm and the Base64 text are copied as they are. After that, each one is
 * passed with its previous value to Info.ProcessString. SerializeProperties writes only the
 * non-null fields after the base class's, and DeserializeProperties reads the same three keys
 * back.
 */
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink {
	[ComVisible(true)]
	public class CertificateInfo : Info {
		
		public string Fingerprint {
			get;
			set;
		}
		
		public string FingerprintAlgorithm {
			get;
			set;
		}

		/// <summary>
		/// Filled from CertificateStats.CertificateBase64 and stored in JSON under the key
		/// "base64".
		/// </summary>
		public string Base64 {
			get;
			set;
		}

		public CertificateInfo() {
		}
		
		/// <summary>
		/// A null lastStats means this is the first report. stats itself is always dereferenced, so
		/// it must be non-null.
		/// </summary>
		internal CertificateInfo(CertificateStats stats, CertificateStats lastStats) {
			var firstTime = (lastStats == null);

			this.Fingerprint = (firstTime) ? stats.Fingerprint : Info.ProcessString(stats.Fingerprint, lastStats.Fingerprint);
			this.FingerprintAlgorithm = (firstTime) ? stats.FingerprintAlgorithm : Info.ProcessString(stats.FingerprintAlgorithm, lastStats.FingerprintAlgorithm);
			this.Base64 = (firstTime) ? stats.CertificateBase64 : Info.ProcessString(stats.CertificateBase64, lastStats.CertificateBase64); 
		}

		public string ToJson() {
			return CertificateInfo.ToJson(this);
		}
		
		public static string ToJson(CertificateInfo instance) {
			return JsonSerializer.SerializeObject(instance, (obj, jsonObject) => {
				obj.SerializeProperties(jsonObject);
			});
		}
		
		public static CertificateInfo FromJson(string instanceJson) {
			return JsonSerializer.DeserializeObject<CertificateInfo>(instanceJson, () => {
				return new CertificateInfo();
			}, (obj, key, valueJson) => {
				obj.DeserializeProperties(key, valueJson);
			});
		}
		
		public static string ToJsonArray(CertificateInfo[] array) {
			return JsonSerializer.SerializeObjectArray(array, (item) => {
				return CertificateInfo.ToJson(item);
			});
		}
		
		public static CertificateInfo[] FromJsonArray(string arrayJson) {
			var list = JsonSerializer.DeserializeObjectArray(arrayJson, (itemJson) => {
				return CertificateInfo.FromJson(itemJson);
			});
			// Returns null, not an empty array, when DeserializeObjectArray yields no list.
			return (list == null) ? null : list.ToArray();
		}
		
		protected override void SerializeProperties(Dictionary<string, string> jsonObject) {
			base.SerializeProperties(jsonObject);

			if (this.Fingerprint != null) {
				jsonObject["fingerprint"] = JsonSerializer.SerializeString(Fingerprint);
			}
			if (this.FingerprintAlgorithm != null) {
				jsonObject["fingerprintAlgorithm"] = JsonSerializer.SerializeString(FingerprintAlgorithm);
			}
			if (this.Base64 != null) {
				jsonObject["base64"] = JsonSerializer.SerializeString(Base64);
			}
		}
		
		protected override void DeserializeProperties(string key, string valueJson) {
			base.DeserializeProperties(key, valueJson);

			// Keys other than these three are ignored once the base class has seen them.
			switch (key) {
				case "fingerprint":
					this.Fingerprint = JsonSerializer.DeserializeString(valueJson);
					break;
				case "fingerprintAlgorithm":
					this.FingerprintAlgorithm = JsonSerializer.DeserializeString(valueJson);
					break;
				case "base64":
					this.Base64 = JsonSerializer.DeserializeString(valueJson);
					break;
			}
		}
	}
}
