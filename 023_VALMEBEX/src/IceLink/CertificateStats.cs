using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Contains certificate stats for a connection.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CertificateStats : BaseStats, IEquivalent<CertificateStats>
    {
        /// <summary>
        /// The certificate fingerprint.
        /// </summary>
		public string Fingerprint { get; internal set; }

        /// <summary>
        /// The certificate fingerprint algorithm.
        /// </summary>
		public string FingerprintAlgorithm { get; internal set; }

        /// <summary>
        /// The certificate in base 64.
        /// </summary>
		public string CertificateBase64 { get; internal set; }

        /// <summary>
        /// Converts the object to a JSON string.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Converts the object to a JSON string.
        /// </summary>
        public static string ToJson(CertificateStats certificate)
        {
			return JsonSerializer.SerializeObject(certificate, (obj, jsonObject) =>
            {
				obj.SerializeProperties(jsonObject);
			});
        }

        /// <summary>
        /// Converts the JSON string to an object.
        /// </summary>
        public static CertificateStats FromJson(string certificateJson)
        {
            return JsonSerializer.DeserializeObject(certificateJson, () =>
            {
                return new CertificateStats();
            }, (obj, key, valueJson) =>
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        /// <summary>
        /// Converts the object array to a JSON string.
        /// </summary>
        public static string ToJsonArray(CertificateStats[] certificates)
        {
            return JsonSerializer.SerializeObjectArray(certificates, (obj) =>
            {
                return CertificateStats.ToJson(obj);
            });
        }

        /// <summary>
        /// Converts the JSON string to an object array.
        /// </summary>
        public static CertificateStats[] FromJsonArray(string certificatesJson)
        {
            var list = JsonSerializer.DeserializeObjectArray(certificatesJson, (objJson) =>
            {
                return CertificateStats.FromJson(objJson);
            });

            // A null from the array reader is passed through as null rather than turned into an
            // empty array.
            if (list == null)
                return null;

            return list.ToArray();
        }

        /// <summary>
        /// Serializes the properties to the specified JSON dictionary.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // The base class writes its keys first, so a key written here with the same name
            // replaces the base value.
            base.SerializeProperties(jsonObject);
            // Null properties are left out of the JSON entirely, so reading it back leaves them
            // null rather than empty.
            if (Fingerprint != null) { jsonObject["fingerprint"] = JsonSerializer.SerializeString(Fingerprint); }
            if (FingerprintAlgorithm != null) { jsonObject["fingerprintAlgorithm"] = JsonSerializer.SerializeString(FingerprintAlgorithm); }
            if (CertificateBase64 != null) { jsonObject["certificateBase64"] = JsonSerializer.SerializeString(CertificateBase64); }
        }

        /// <summary>
        /// Deserializes a property to the object.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Every key goes to the base class first and then to the switch, so base and derived
            // keys can share one dictionary walk.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                // Keys not listed here are ignored, so JSON from a newer writer with extra fields
                // still loads.
                case "fingerprint":
                    Fingerprint = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "fingerprintAlgorithm":
                    FingerprintAlgorithm = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "certificateBase64":
                    CertificateBase64 = JsonSerializer.DeserializeString(valueJson);
                    break;
            }
        }

        /// <summary>
        /// Returns true if the supplied instance has the same property values as this one.
        /// </summary>
        public bool IsEquivalent(CertificateStats instance)
        {
            // Comparison is by ordinal string value; two instances with all three properties null
            // are equivalent.
            if (instance == null) return false;
            return
                instance.Fingerprint == Fingerprint &&
                instance.FingerprintAlgorithm == FingerprintAlgorithm &&
                instance.CertificateBase64 == CertificateBase64;
        }
    }
}
