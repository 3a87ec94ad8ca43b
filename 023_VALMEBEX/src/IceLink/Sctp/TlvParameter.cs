using System;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Represents the parameter of a chunk to be used when making an SCTP data chunk, in the form of a
    /// "Type-Length-Value" encoding format.
    /// </summary>
    internal abstract class TlvParameter
    {
        /// <summary>
        /// Gets the byte array of this TLV instance
        /// </summary>
        /// <returns>
        /// Byte array representing this TLV instance
        /// </returns>
        public abstract byte[] GetBytes ();

        #region Propreties
        /// <summary>
        /// Gets the type.
        /// </summary>
        /// <value>
        /// The type.
        /// </value>
        public int Type { get; protected set; }

        /// <summary>
        /// Gets a value indicating whether not or not to process further parameters if the current parameter is not recognized.
        /// </summary>
        /// <value>
        /// <c>true</c> if do not process further parameters if it is not recognized; otherwise, <c>false</c>.
        /// </value>
        public bool DoNotProcessFurtherParametersIfItIsNotRecognized
        {
            get
            {
                // The first byte of the big-endian 16-bit type holds the two action bits.
                var type = Binary.ToBytes16(Type, false)[0];
                // The high bit clear means parsing stops at an unrecognized parameter; for example
                // type 0x8002 has it set, so parsing continues.
                return (type & 0x80) != 0x80 ? true : false;
            }
        }

        /// <summary>
        /// Gets a value indicating whether or not to report to a sender if the current parameter is not recognized or not.
        /// </summary>
        /// <value>
        /// <c>true</c> if report to sender if it is not recognized; otherwise, <c>false</c>.
        /// </value>
        public bool ReportToSenderIfItIsNotRecognized
        {
            get
            {
                var type = Binary.ToBytes16(Type, false)[0];
                // Bit 0x40 set means an unrecognized parameter is reported back to the sender.
                return (type & 0x40) != 0x40 ? false : true;
            }
        }
        #endregion

        #region Methods

        /// <summary>
        /// Parses the bytes into a TlvParameter
        /// </summary>
        /// <returns>
        /// A TLV Parameter Chunk instance if successful, null otherwise.
        /// </returns>
        /// <param name='value'>
        /// Buffer of SCTP bytes
        /// </param>
        /// <param name='startIndex'>
        /// The starting point to offset the "value" bytes.  This is used because a non-array index of bytes may start
        /// a scan/parse from the middle of a byte array
        /// </param>
        /// <param name="offsetPlus">
        /// A variable to store the next advance of the passed in bytes buffer for continued processing
        /// </param>
        public static TlvParameter ParseBytes(byte[] value, int startIndex, out int offsetPlus)
        {
            byte[] bytes;
            int type;
            // Make sure we don't have anything out of bounds and trim our byte array down to what we want
            try
            {
                // The trimmed copy makes each parameter parser read from offset 0; a startIndex
                // past the end throws and produces null.
                bytes = new byte[value.Length - startIndex];
                BitAssistant.Copy(value, startIndex, bytes, 0, bytes.Length);

                type = Binary.FromBytes16(bytes, 0, false);
            }
            catch (Exception)
            {
                offsetPlus = 0;
                // Could be an out of bounds exception if the data was malformed, don't crash
                Log.Warn("Error parsing SCTP TLV Parameter");
                return null;
            }

            // Heartbeat Info (1)
            if (type == TlvParameterType.HeartbeatInfo)
            {
                return HeartbeatInfoChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // IPv4 (5)
            else if (type == TlvParameterType.Ipv4)
            {
                return IPv4ChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Cookie Preservative (9)
            else if (type == TlvParameterType.CookiePreservative)
            {
                return CookiePreservativeChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Unrecognized Parameter (8)
            else if (type == TlvParameterType.UnrecognizedParameter)
            {
                return UnrecognizedParameterChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // State Cookie (7)
            else if (type == TlvParameterType.Cookie)
            {
                return StateCookieChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Host Name Address (11)
            else if (type == TlvParameterType.HostName)
            {
                return HostNameAddressChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Supported Address Types (12)
            else if (type == TlvParameterType.AddrTypes)
            {
                return SupportedAddressTypesChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Pad (32773)
            else if (type == TlvParameterType.Pad)
            {
                return PadChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Forward TSN-Supported (49152)
            else if (type == TlvParameterType.ForwardTsnSupported)
            {
                return ForwardTsnSupportedChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Supported Extensions (32776)
            else if (type == TlvParameterType.SupportedExtensions)
            {
                return SupportedExtensionsChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Random (32770)
            else if (type == TlvParameterType.Random)
            {
                return RandomChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Requested HMAC-SHA Algorithm (32772)
            else if (type == TlvParameterType.RequestedHmacAlgorithm)
            {
                return RequestedHmacAlgorithmChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Chunk List (32771)
            else if (type == TlvParameterType.ChunkList)
            {
                return ChunkListChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
            // Generic (Anything Else)
            else
            {
                // Unknown types still parse as generic parameters, so the caller can use the
                // action bits above.
                return GenericChunkParameter.ParseBytes(bytes, out offsetPlus);
            }
        }

        /// <summary>
        /// Determines whether the specified parameter should be recognized and manually reported even
        /// though it is a known type or not.  This is used for instance in the case of losing an HMAC algorithm
        /// that cannot be read but must be recognized and reported on top of the fact that it is unknown (for
        /// instance the Forward TSN Supported Parameter by unspecified vendors).
        /// </summary>
        /// <returns>
        /// <c>true</c> if the specified parameter is in a manual list; otherwise, <c>false</c>.
        /// </returns>
        /// <param name="parameter">The parameter to be evaluated.</param>
        public static bool IsInManualListOfUnrecognizedChunkParameterThatMustBeReported(int parameter)
        {
            // Forward TSN Supported Parameter
            if (parameter == TlvParameterType.ForwardTsnSupported)
            {
                return true;
            }
            return false;
        }
        #endregion
    }
}
