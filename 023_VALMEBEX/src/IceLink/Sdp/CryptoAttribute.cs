/*
 * Models an SDP crypto attribute with a tag, a crypto-suite name, key params and session params,
 * and converts it between its attribute-value text and those fields. FromAttributeValue splits
 * text of the form "tag suite key-params [session params]" into a new instance, and
 * GetAttributeValue writes the fields back as space-separated text. GetKey and GetSalt both read
 * the "inline" key param, which SetKeySalt fills, and split its Base64 bytes into a 16-byte key
 * and a 14-byte salt for the two AES suites.
 */
using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://tools.ietf.org/html/rfc4568">RFC 4568: Session Description Protocol (SDP) Security Descriptions for Media Streams</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CryptoAttribute : VALMEBEX.IceLink.Sdp.Attribute {
        /// <summary>
        /// Gets or sets the tag.
        /// </summary>
        /// <value>The tag.</value>
        public int Tag {
            get;
            set;
        }

        /// <summary>
        /// Gets the crypto-suite.
        /// </summary>
        /// <value>The crypto-suite.</value>
        public string CryptoSuite {
            get;
            private set;
        }

        /// <summary>
        /// Gets the key params.
        /// </summary>
        /// <value>The key params.</value>
        public Dictionary<string, string> KeyParams {
            get;
            private set;
        }

        /// <summary>
        /// Gets the session params.
        /// </summary>
        /// <value>The session params.</value>
        public List<string> SessionParams {
            get;
            private set;
        }

        /// <summary>
        /// Sets the attribute type and multiplexing category. Both the public constructor and
        /// FromAttributeValue rely on this, so every instance carries them.
        /// </summary>
        private CryptoAttribute() {
            AttributeType = AttributeType.CryptoAttribute;
            MultiplexingCategory = VALMEBEX.IceLink.Sdp.AttributeCategory.Transport;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="CryptoAttribute"/> class.
        /// </summary>
        /// <param name="tag">The tag.</param>
        /// <param name="cryptoSuite">The crypto-suite.</param>
        public CryptoAttribute(int tag, string cryptoSuite)
            : this() {
            Tag = tag;
            CryptoSuite = cryptoSuite;
            // Starts with empty collections so SetKeySalt and GetAttributeValue can use them at
            // once; GetKey throws until an "inline" entry exists.
            KeyParams = new Dictionary<string, string>();
            SessionParams = new List<string>();
        }

        /// <summary>
        /// Gets a crypto attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static CryptoAttribute FromAttributeValue(string value) {
            // The tag is the text before the first space. Input with no space makes Substring get
            // a length of -1 and throw.
            var index = value.IndexOf(" ");
            var tag = ParseAssistant.ParseIntegerValue(value.Substring(0, index));
            value = value.Substring(index + 1);
            index = value.IndexOf(" ");
            // The suite must also be followed by a space, or Substring throws here.
            var cryptoSuite = value.Substring(0, index);
            value = value.Substring(index + 1);
            var keyParams = new Dictionary<string, string>();
            var sessionParams = new List<string>();
            index = value.IndexOf(" ");
            // With no further space there are no session params. Each ';'-separated entry is then
            // split at its first ':', so "inline:KEY|2^20" gives key "inline" and value
            // "KEY|2^20". Entries without ':' are skipped.
            if (index == -1) {
                foreach (var keyParam in value.Split(';')) {
                    var index2 = keyParam.IndexOf(":");
                    if (index2 != -1) {
                        var key = keyParam.Substring(0, index2);
                        var val = keyParam.Substring(index2 + 1);
                        keyParams[key] = val;
                    }
                }
            } else {
                // In this branch, key params are the text before the next space, and only entries
                // that split into exactly two parts at ':' are kept.
                foreach (var keyParam in value.Substring(0, index).Split(';')) {
                    var parts = keyParam.Split(':');
                    if (parts.Length == 2) {
                        keyParams[parts[0]] = parts[1];
                    }
                }
                value = value.Substring(index + 1);
                // Every remaining space-separated token becomes a session param, such as
                // UNENCRYPTED_SRTP.
                foreach (var sessionParam in value.Split(' ')) {
                    sessionParams.Add(sessionParam);
                }
            }
            // The object initializer goes through the private constructor, so the private setters
            // can be assigned here.
            return new CryptoAttribute() { Tag = tag, CryptoSuite = cryptoSuite, KeyParams = keyParams, SessionParams = sessionParams};
        }

        /// <summary>
        /// Gets the cryptographic key.
        /// </summary>
        public DataBuffer GetKey() {
            if (CryptoSuite == VALMEBEX.IceLink.Sdp.CryptoSuite.AesCM128HmacSha180) {
                // A missing "inline" entry makes the dictionary indexer throw.
                var keyAndSalt = this.KeyParams["inline"];
                // Anything from '|' on is cut off, so only the Base64 key and salt text is
                // decoded.
                var lifetimeIndex = keyAndSalt.IndexOf("|");
                if (lifetimeIndex != -1) {
                    keyAndSalt = keyAndSalt.Substring(0, lifetimeIndex);
                }
                var bytes = Base64.Decode(keyAndSalt);
                // Both AES suites need 30 bytes: a 16-byte key followed by a 14-byte salt.
                if (bytes.Length != 30) {
                    throw new Exception("Unexpected key/salt length.");
                }
                // The first 16 bytes of the decoded 30 are the key.
                return DataBuffer.Wrap(BitAssistant.SubArray(bytes, 0, 16));
            } else if (CryptoSuite == VALMEBEX.IceLink.Sdp.CryptoSuite.AesCm128HmacSha132) {
                var keyAndSalt = this.KeyParams["inline"];
                var lifetimeIndex = keyAndSalt.IndexOf("|");
                if (lifetimeIndex != -1) {
                    keyAndSalt = keyAndSalt.Substring(0, lifetimeIndex);
                }
                var bytes = Base64.Decode(keyAndSalt);
                if (bytes.Length != 30) {
                    throw new Exception("Unexpected key/salt length.");
                }
                return DataBuffer.Wrap(BitAssistant.SubArray(bytes, 0, 16));
            }
            // Any other suite, including the two NULL suites, throws.
            throw new Exception(string.Format("Unrecognized crypto-suite: {0}.", CryptoSuite));
        }

        /// <summary>
        /// Gets the cryptographic salt.
        /// </summary>
        public DataBuffer GetSalt() {
            if (CryptoSuite == VALMEBEX.IceLink.Sdp.CryptoSuite.AesCM128HmacSha180) {
                // Reads the same "inline" value as GetKey, with the same '|' trimming and 30-byte
                // check.
                var keyAndSalt = this.KeyParams["inline"];
                var lifetimeIndex = keyAndSalt.IndexOf("|");
                if (lifetimeIndex != -1) {
                    keyAndSalt = keyAndSalt.Substring(0, lifetimeIndex);
                }
                var bytes = Base64.Decode(keyAndSalt);
                if (bytes.Length != 30) {
                    throw new Exception("Unexpected key/salt length.");
                }
                // The salt is the last 14 bytes, offsets 16 to 29.
                return DataBuffer.Wrap(BitAssistant.SubArray(bytes, 16, 14));
            } else if (CryptoSuite == VALMEBEX.IceLink.Sdp.CryptoSuite.AesCm128HmacSha132) {
                var keyAndSalt = this.KeyParams["inline"];
                var lifetimeIndex = keyAndSalt.IndexOf("|");
                if (lifetimeIndex != -1) {
                    keyAndSalt = keyAndSalt.Substring(0, lifetimeIndex);
                }
                var bytes = Base64.Decode(keyAndSalt);
                if (bytes.Length != 30) {
                    throw new Exception("Unexpected key/salt length.");
                }
                return DataBuffer.Wrap(BitAssistant.SubArray(bytes, 16, 14));
            }
            throw new Exception(string.Format("Unrecognized crypto-suite: {0}.", CryptoSuite));
        }

        /// <summary>
        /// Sets the cryptographic key and salt.
        /// </summary>
        public CryptoAttribute SetKeySalt(byte[] key, byte[] salt) {
            // Stores the key bytes and then the salt bytes in one array. No lengths are checked
            // here, but GetKey and GetSalt later require 16 + 14 = 30 bytes.
            var keyAndSalt = new byte[key.Length + salt.Length];
            for (var ii = 0; ii < key.Length; ii++) {
                keyAndSalt[ii] = key[ii];
            }
            for (var ii = 0; ii < salt.Length; ii++) {
                keyAndSalt[key.Length + ii] = salt[ii];
            }
            // Overwrites any earlier "inline" value, including any '|' suffix it had.
            KeyParams["inline"] = Base64.Encode(keyAndSalt);
            // Returns this instance so calls can be chained after construction.
            return this;
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            var valueBuilder = new StringBuilder();
            // Writes the tag, then the suite, each separated by one space.
            valueBuilder.Append(Tag.ToString());
            valueBuilder.Append(" ");
            valueBuilder.Append(CryptoSuite);
            // Each key param is written as " key:value", with a space before it.
            foreach (var keyParam in KeyParams.Keys) {
                valueBuilder.Append(" ");
                valueBuilder.Append(keyParam);
                valueBuilder.Append(":");
                valueBuilder.Append(KeyParams[keyParam]);
            }
            // Session params follow the key params in list order, each after a space.
            foreach (var sessionParam in SessionParams) {
                valueBuilder.Append(" ");
                valueBuilder.Append(sessionParam);
            }
            return valueBuilder.ToString();
        }
    }
}
