using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Internal representation of a state (for initialization) cookie.
    /// </summary>
    internal class StateCookie
    {
        #region Properties

        /// <summary>
        /// Gets or sets the timestamp.
        /// </summary>
        /// <value>
        /// The timestamp.
        /// </value>
        public long Timestamp { get; set; }

        /// <summary>
        /// Gets or sets my verification tag.
        /// </summary>
        /// <value>
        /// My verification tag.
        /// </value>
        public long MyVerificationTag { get; set; }

        /// <summary>
        /// Gets or sets the peer verification tag.
        /// </summary>
        /// <value>
        /// The peer verification tag.
        /// </value>
        public long PeerVerificationTag { get; set; }

        /// <summary>
        /// Gets or sets the peer receiver window credit.
        /// </summary>
        /// <value>
        /// The peer receiver window credit.
        /// </value>
        public long PeerReceiverWindowCredit { get; set; }

        /// <summary>
        /// Gets or sets the last received tsn from peer.
        /// </summary>
        /// <value>
        /// The last received tsn from peer.
        /// </value>
        public long LastReceivedTsnFromPeer { get; set; }

        /// <summary>
        /// Gets or sets the number of outbound streams.
        /// </summary>
        /// <value>
        /// The number of outbound streams.
        /// </value>
        public int NumberOfOutboundStreams { get; set; }

        /// <summary>
        /// Gets or sets the partial reliability extension supported.
        /// </summary>
        /// <value>
        /// The partial reliability extension supported.
        /// </value>
        public bool PartialReliabilityExtensionSupported { get; set; }

        /// <summary>
        /// Gets or sets the secret key.
        /// </summary>
        /// <value>
        /// The secret key.
        /// </value>
        public DataBuffer SecretKey { get; set; }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="StateCookie"/> class.
        /// </summary>
        /// <param name="myVTag">My verification tag.</param>
        /// <param name="peerVTag">The peer verification tag.</param>
        /// <param name="peerReceiverWindowCredit">The peer receiver window credit.</param>
        /// <param name="lastReceivedTsnFromPeer">The last received tsn from peer.</param>
        /// <param name="outboundStreams">The number of outbound streams.</param>
        /// <param name="timestamp">The timestamp.</param>
        /// <param name="secretKey">The secret key.</param>
        /// <param name="partialReliabilitySupported">The partial reliability supported.</param>
        public StateCookie(long myVTag, long peerVTag, long peerReceiverWindowCredit,
                           long lastReceivedTsnFromPeer, int outboundStreams, long timestamp,
                           DataBuffer secretKey, bool partialReliabilitySupported)
        {
            MyVerificationTag = myVTag;
            PeerVerificationTag = peerVTag;
            PeerReceiverWindowCredit = peerReceiverWindowCredit;
            LastReceivedTsnFromPeer = lastReceivedTsnFromPeer;
            NumberOfOutboundStreams = outboundStreams;
            Timestamp = timestamp;
            SecretKey = secretKey;
            PartialReliabilityExtensionSupported = partialReliabilitySupported;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Gets the byte array representation of this state cookie.
        /// </summary>
        /// <returns>
        /// A byte array representation of this state cookie.
        /// </returns>
        public byte[] GetBytes()
        {
            return GetBytes(this);
        }

        /// <summary>
        /// Gets the byte array representation of the state cookie.
        /// </summary>
        /// <param name="cookie">The state cookie.</param>
        /// <returns>A byte array representation of the state cookie.</returns>
        public static byte[] GetBytes(StateCookie cookie)
        {
            // Layout: 8-byte timestamp, four 32-bit fields, a 16-bit stream count and a 1-byte
            // flag, which totals 27 bytes, followed by an HMAC-SHA1 over those 27 bytes.
            var data = new ByteCollection();
            data.AddRange(Binary.ToBytes64(cookie.Timestamp, false));
            data.AddRange(Binary.ToBytes32(cookie.MyVerificationTag, false));
            data.AddRange(Binary.ToBytes32(cookie.PeerVerificationTag, false));
            data.AddRange(Binary.ToBytes32(cookie.PeerReceiverWindowCredit, false));
            data.AddRange(Binary.ToBytes32(cookie.LastReceivedTsnFromPeer, false));
            data.AddRange(Binary.ToBytes16(cookie.NumberOfOutboundStreams, false));
            if (cookie.PartialReliabilityExtensionSupported)
            {
                data.AddRange(Binary.ToBytes8(1));
            }
            else
            {
                data.AddRange(Binary.ToBytes8(0));
            }

            // The MAC uses the cookie's own key, so ParseBytes must be given the same key or the
            // cookie is rejected.
            byte[] mac = MacContextBase.Compute(MacType.HmacSha1, cookie.SecretKey, DataBuffer.Wrap(data.ToArray())).ToArray();
            data.AddRange(mac);

            return data.ToArray();
        }

        /// <summary>
        /// Parses the bytes to create a new state cookie.
        /// </summary>
        /// <param name="value">The bytes containing the state cookie.</param>
        /// <param name="startIndex">The index to start parsing the state cookie.</param>
        /// <param name="offsetPlus">The offset plus.</param>
        /// <param name="secretKey">The secret key.</param>
        /// <returns>The created parsed state cookie.</returns>
        public static StateCookie ParseBytes(byte[] value, int startIndex, out int offsetPlus, DataBuffer secretKey)
        {
            // Trim our byte array down to what we want.
            var bytes = new byte[value.Length - startIndex];
            // Copies from startIndex to the end of the buffer, so anything after the cookie is
            // carried along and ignored.
            BitAssistant.Copy(value, startIndex, bytes, 0, bytes.Length);

            return ParseBytes(bytes, out offsetPlus, secretKey);
        }

        /// <summary>
        /// Parses the bytes to create a new state cookie.
        /// </summary>
        /// <param name="bytes">The bytes containing the state cookie.</param>
        /// <param name="offsetPlus">The offset plus.</param>
        /// <param name="secretKey">The secret key.</param>
        /// <returns>The created parsed state cookie.</returns>
        public static StateCookie ParseBytes(byte[] bytes, out int offsetPlus, DataBuffer secretKey)
        {
            // Copy our data into our variables
            long timestamp = Binary.FromBytes64(bytes, 0, false);
            long myVTag = Binary.FromBytes32(bytes, 8, false);
            long peerVTag = Binary.FromBytes32(bytes, 12, false);
            long peerRWC = Binary.FromBytes32(bytes, 16, false);
            long lastRTSN = Binary.FromBytes32(bytes, 20, false);
            int outboundS = Binary.FromBytes16(bytes, 24, false);
            int reliability = Binary.FromBytes8(bytes, 26);

            bool partialSupported = false;
            if (reliability != 0)
            {
                partialSupported = true;
            }

            // Create our state cookie check segment we can use to see if we wrote it (i.e. if the state cookie is still valid)
            // This contains everything BUT the MAC at the end (which is what relates to the state cookie)
            var bytesToCheck = new byte[27];
            BitAssistant.Copy(bytes, 0, bytesToCheck, 0, bytesToCheck.Length);

            // Compute our HMAC-SHA1 on the section of bytes
            var computed = MacContextBase.Compute(MacType.HmacSha1, secretKey, DataBuffer.Wrap(bytesToCheck)).ToArray();
            int macLength = computed.Length;

            // Now copy the final computed bytes to compare
            bytesToCheck = new byte[macLength];
            // A buffer shorter than 27 plus the MAC length throws here instead of returning null.
            BitAssistant.Copy(bytes, 27, bytesToCheck, 0, bytesToCheck.Length);

            // Ensure that our opened state cookie does contain the "newly" (known) values
            if (BitAssistant.SequencesAreEqualConstantTime(bytesToCheck, computed))
            {
                // The state cookie is our "advance" position plus the length of the MAC added
                offsetPlus = 27 + macLength;

                return new StateCookie(myVTag, peerVTag, peerRWC, lastRTSN, outboundS, timestamp, secretKey, partialSupported);
            }
            else
            {
                offsetPlus = 0;
                // A MAC mismatch returns null with zero advance; the fields read above are
                // dropped.
                return null;
            }
        }
        #endregion
    }
}
