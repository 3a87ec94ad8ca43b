using System;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A RID restriction.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class RidRestriction
    {
        /// <summary>
        /// The maximum width restriction key.
        /// </summary>
        public static string MaxWidthKey
        {
            get
            {
                // Each key property returns a fixed literal, so keys match exactly and
                // case-sensitively in GetRestrictionValue and in parsed text.
                return "max-width";
            }
        }

        /// <summary>
        /// The maximum height restriction key.
        /// </summary>
        public static string MaxHeightKey
        {
            get
            {
                return "max-height";
            }
        }

        /// <summary>
        /// The maximum frame rate restriction key.
        /// </summary>
        public static string MaxFramesPerSecondKey
        {
            get
            {
                return "max-fps";
            }
        }

        /// <summary>
        /// The maximum frame size restriction key.
        /// </summary>
        public static string MaxFrameSizeKey
        {
            get
            {
                return "max-fs";
            }
        }

        /// <summary>
        /// The maximum bit rate restriction key.
        /// </summary>
        public static string MaxBitrateKey
        {
            get
            {
                return "max-br";
            }
        }

        /// <summary>
        /// The maximum pixels per second restriction key.
        /// </summary>
        public static string MaxPixelsPerSecondKey
        {
            get
            {
                return "max-pps";
            }
        }

        /// <summary>
        /// The maximum bits per pixel restriction key.
        /// </summary>
        public static string MaxBitsPerPixelKey
        {
            get
            {
                return "max-bpp";
            }
        }

        /// <summary>
        /// The depend restriction key.
        /// </summary>
        public static string DependKey
        {
            get
            {
                // "depend" is a key like the others; a restriction may also be a bare key with no
                // value.
                return "depend";
            }
        }

        /// <summary>
        /// Create a RID restriction.
        /// </summary>
        /// <param name="key">The restriction key.</param>
        public RidRestriction(string key)
            : this(key, null)
        {
        }

        /// <summary>
        /// Create a RID restriction.
        /// </summary>
        /// <param name="key">The restriction key.</param>
        /// <param name="value">The restriction value.</param>
        public RidRestriction(string key, string value)
        {
            // Empty keys are rejected too, because a restriction with an empty key would serialize
            // as nothing between the semicolons.
            if (string.IsNullOrEmpty(key))
            {
                throw new Exception("RID restriction 'key' cannot be null.");
            }

            Key = key;
            // A null value marks a bare key and is written without "=", so null and empty are
            // written differently: "key" for null, "key=" for empty.
            Value = value;
        }

        /// <summary>
        /// The restriction key.
        /// </summary>
        public string Key
        {
            get;
            private set;
        }

        /// <summary>
        /// The restriction value.
        /// </summary>
        public string Value
        {
            get;
            // Value stays settable while Key is fixed once the restriction is constructed.
            set;
        }
    }
}
