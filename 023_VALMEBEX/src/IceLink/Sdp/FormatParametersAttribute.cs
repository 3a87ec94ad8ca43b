using VALMEBEX;
using VALMEBEX.IceLink.Sdp;
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sdp {
    /// <summary>
    /// <see href="http://www.ietf.org/rfc/rfc3264"> RFC 3264: Fmtp attribute</see>
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class FormatParametersAttribute : VALMEBEX.IceLink.Sdp.Attribute {
        /// <summary>
        /// Gets or sets the format.
        /// </summary>
        /// <value>The format.</value>
        public int Format {
            get;
            set;
        }

        /// <summary>
        /// Gets the format-specific parameters.
        /// </summary>
        /// <value>The format-specific parameters.</value>
        public string FormatSpecificParameters { 
            get; 
            private set;
        }

        private FormatParametersAttribute()
            : base() {
            AttributeType = AttributeType.FormatParametersAttribute;
            MultiplexingCategory = VALMEBEX.IceLink.Sdp.AttributeCategory.IdenticalPerPT;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FormatParametersAttribute"/> class.
        /// </summary>
        /// <param name="format">The format.</param>
        public FormatParametersAttribute(int format)
            : this(format, null) {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="FormatParametersAttribute"/> class.
        /// </summary>
        /// <param name="format">The format.</param>
        /// <param name="formatSpecificParameters">The format-specific parameters.</param>
        public FormatParametersAttribute(int format, string formatSpecificParameters)
            : this() {
            Format = format;
            FormatSpecificParameters = formatSpecificParameters;
        }

        /// <summary>
        /// Gets a format parameters attribute from the attribute value.
        /// </summary>
        /// <param name="value">The attribute value.</param>
        public static FormatParametersAttribute FromAttributeValue(string value) {
            // Value is "format params", e.g. "111 minorate=10;useinbandfec=1". With no space
            // IndexOf gives -1 and Substring throws.
            var spaceIndex = value.IndexOf(" ");
            var s = value.Substring(0, spaceIndex);
            var f = ParseAssistant.ParseIntegerValue(s);
            var formatSpecificParameters = value.Substring(spaceIndex + 1);
            return new FormatParametersAttribute() {
                Format = f,
                FormatSpecificParameters = formatSpecificParameters
            };
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        protected override string GetAttributeValue() {
            var sb = new System.Text.StringBuilder();
            sb.Append(Format.ToString());
            sb.Append(" ");
            sb.Append(FormatSpecificParameters);
            return sb.ToString();
        }

        /// <summary>
        /// Gets the specified property.
        /// </summary>
        /// <param name="key">The name of the property.</param>
        /// <returns>The property value.</returns>
        public string GetFormatSpecificParameter(string key) {
            // The dictionary indexer throws when the key is absent; use
            // TryGetFormatSpecificParameter to avoid that.
            var map = DeserializeFormatSpecificParameters();
            return map[key];
        }

        /// <summary>
        /// Attempts to get the specified property.
        /// </summary>
        /// <param name="key">The name of the property.</param>
        /// <param name="value">The property value.</param>
        /// <returns>True if the value exists and is retrieved; false otherwise.</returns>
        public bool TryGetFormatSpecificParameter(string key, out string value) {
            var map = DeserializeFormatSpecificParameters();
            value = null;
            return map.TryGetValue(key, out value);
        }

        /// <summary>
        /// Sets the specified property.
        /// </summary>
        /// <param name="key">The name of the property.</param>
        /// <param name="value">The property value.</param>
        public void SetFormatSpecificParameter(string key, string value) {
            // Parses the whole string, changes one entry and re-serializes it. Parameter order
            // then follows dictionary enumeration, and any spaces after ';' are lost.
            var map = DeserializeFormatSpecificParameters();
            map[key] = value;
            SerializeFormatSpecificParameters(map);
        }

        /// <summary>
        /// Removes the specified property.
        /// </summary>
        public bool UnsetFormatSpecificParameter(string key) {
            // Rewrites the string only when the key was actually present.
            var map = DeserializeFormatSpecificParameters();
            if (map.Remove(key)) {
                SerializeFormatSpecificParameters(map);
                return true;
            } else {
                return false;
            }
        }

        /// <summary>
        /// Deserializes format specific parameters.
        /// </summary>
        public Dictionary<string, string> DeserializeFormatSpecificParameters() {
            var map = new Dictionary<string, string>();
            var formatSpecificParameters = this.FormatSpecificParameters;
            // Null parameters give an empty map.
            if (formatSpecificParameters != null) {
                // Entries are ';'-separated and trimmed. "a=1; b" gives {a:"1", b:null}. All
                // text after the first '=' is kept as the value.
                foreach (var variable in formatSpecificParameters.Split(';')) {
                    var keyValue = variable.Trim().Split(new[] { '=' }, 2);
                    if (keyValue.Length == 1) {
                        map[keyValue[0]] = null;
                    } else {
                        map[keyValue[0]] = keyValue[1];
                    }
                }
            }
            return map;
        }

        /// <summary>
        /// Serializes format specific parameters.
        /// </summary>
        /// <param name="map">The map.</param>
        public void SerializeFormatSpecificParameters(Dictionary<string, string> map) {
            // Null values are written as a bare key. Entries are joined with ';' and no spaces,
            // e.g. {a:"1", b:null} gives "a=1;b".
            var formatSpecificParameters = new List<string>();
            foreach (var key in map.Keys) {
                if (map[key] == null) {
                    formatSpecificParameters.Add(key);
                }
                else {
                    formatSpecificParameters.Add(string.Join("=", key, map[key]));
                }
            }
            FormatSpecificParameters = string.Join(";", formatSpecificParameters.ToArray());
        }
    }
}
