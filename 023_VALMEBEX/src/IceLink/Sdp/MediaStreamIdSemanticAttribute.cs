using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents a media stream identification semantics attribute ("a=msid-semantic").
    /// </summary>
    [ComVisible(true)]
    public class MediaStreamIdSemanticAttribute : Attribute
    {
        /// <summary>
        /// Gets the semantic token.
        /// </summary>
        private MediaStreamIdSemanticToken SemanticToken { get; set; }

        /// <summary>
        /// Gets or sets the list of media stream identifiers.
        /// </summary>
        public string MsIdList { get; set; }

        /// <summary>
        /// Creates a new media stream identification semantics attribute.
        /// </summary>
        /// <param name="semanticToken">The semantic token.</param>
        public MediaStreamIdSemanticAttribute(MediaStreamIdSemanticToken semanticToken)
            : this(semanticToken, "*")
        {
        }

        /// <summary>
        /// Creates a new media stream identification semantics attribute.
        /// </summary>
        /// <param name="semanticToken">The semantic token.</param>
        /// <param name="msidList">The list of media stream identifiers.</param>
        public MediaStreamIdSemanticAttribute(MediaStreamIdSemanticToken semanticToken, string msidList)
        {
            // MsIdList may be null or empty; GetAttributeValue then writes only the semantic
            // token.
            AttributeType = AttributeType.MediaStreamIdSemanticAttribute;
            SemanticToken = semanticToken;
            MsIdList = msidList;
            MultiplexingCategory = AttributeCategory.Normal;
        }

        /// <summary>
        /// Gets the semantic token string from the enumeration.
        /// </summary>
        /// <param name="semanticToken">The enumeration.</param>
        /// <returns>The token string.</returns>
        private static string GetSemanticTokenString(MediaStreamIdSemanticToken semanticToken)
        {
            // The enumeration is ignored and "WMS" is always returned, so every token writes the
            // same string.
            return "WMS";
        }

        /// <summary>
        /// Gets the semantic token enumeration from a string.
        /// </summary>
        /// <param name="semanticToken">The semantic token string.</param>
        /// <returns>The semantic token enumeration.</returns>
        private static MediaStreamIdSemanticToken GetSemanticTokenFromString(string semanticToken)
        {
            // A null token, an unknown token or "WMS" all end in Wms, so parsing never fails on
            // this field.
            if (semanticToken != null)
            {
                if (semanticToken == "WMS")
                {
                    return MediaStreamIdSemanticToken.Wms;
                }
            }
            return MediaStreamIdSemanticToken.Wms;
        }

        /// <summary>
        /// Gets the attribute value.
        /// </summary>
        /// <returns>The attribute value.</returns>
        protected override string GetAttributeValue()
        {
            // An empty or null list writes just the token, with no trailing space.
            if (string.IsNullOrEmpty(MsIdList))
            {
                return GetSemanticTokenString(SemanticToken);
            }
            return GetSemanticTokenString(SemanticToken) + ' ' + MsIdList;
        }

        /// <summary>
        /// Creates a media stream identification semantics attribute from
        /// a value extracted from an "a=msid-semantic:" line.
        /// </summary>
        /// <param name="value">The value.</param>
        /// <returns>The media stream identification semantics attribute.</returns>
        public static MediaStreamIdSemanticAttribute FromAttributeValue(string value)
        {
            // Split(' ') always returns at least one element, even for an empty string, so the
            // zero-length branch below is never taken.
            string[] tokens = value.Split(' ');
            if (tokens.Length == 0)
            {
                return new MediaStreamIdSemanticAttribute(MediaStreamIdSemanticToken.Wms);
            }

            string semanticToken = tokens[0];
            MediaStreamIdSemanticToken msisemTok = GetSemanticTokenFromString(semanticToken);

            // A single token uses the one-argument constructor, which sets the list to "*".
            if (tokens.Length == 1)
            {
                return new MediaStreamIdSemanticAttribute(msisemTok);
            }

            // The list is everything after the first space, kept with its inner spacing. For
            // example, "WMS a b" gives "a b".
            return new MediaStreamIdSemanticAttribute(msisemTok, value.Substring(semanticToken.Length + 1));
        }
    }
}
