using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    /// <summary>
    /// A class for parsing and encoding ICE fingerprint attributes (a=fingerprint of draft-ietf-mmusic-ice).
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FingerprintAttribute : Attribute
    {
        /// <summary>
        /// Create an ICE fingerprint attribute.
        /// </summary>
        /// <param name="hashFunction">The hash function.</param>
        /// <param name="fingerprint">The fingerprint.</param>
        public FingerprintAttribute(string hashFunction, string fingerprint)
            : this()
        {
            HashFunction = hashFunction;
            // A fingerprint without colons is split into hex pairs. For example "ab12cd" becomes
            // "AB:12:CD". An odd length makes the last Substring throw.
            if (fingerprint.IndexOf(":") < 0)
            {
                List<string> fingerprintParts = new List<string>();
                for (int i = 0; i < fingerprint.Length; i += 2)
                {
                    fingerprintParts.Add(fingerprint.Substring(i, 2));
                }
                fingerprint = string.Join(":", fingerprintParts.ToArray());
            }
            // The constructor uppercases the fingerprint, but parsed fingerprints keep their
            // original case.
            Fingerprint = fingerprint.ToUpper();
        }

        private FingerprintAttribute()
        {
            AttributeType = AttributeType.IceFingerprintAttribute;
            MultiplexingCategory = AttributeCategory.Transport;
        }

        /// <summary>
        /// Parse from attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        /// <returns></returns>
        public static new FingerprintAttribute FromAttributeValue(string value)
        {
            // The text must contain a space after the hash function name, or Substring throws.
            int index = value.IndexOf(" ");
            string hashFunction = value.Substring(0, index);
            value = value.Substring(index + 1);
            string fingerprint = value;

            return new FingerprintAttribute()
            {
                HashFunction = hashFunction,
                Fingerprint = fingerprint
            };
        }

        /// <summary>
        /// Get attribute value.
        /// </summary>
        /// <returns></returns>
        protected override string GetAttributeValue()
        {
            StringBuilder builder = new StringBuilder();

            builder.Append(HashFunction);
            builder.Append(" ");
            builder.Append(Fingerprint);

            return builder.ToString();
        }

        /// <summary>
        /// The hash function.
        /// </summary>
        public string HashFunction
        {
            get;
            private set;
        }

        /// <summary>
        /// The fingerprint.
        /// </summary>
        public string Fingerprint
        {
            get;
            private set;
        }
    }
}
