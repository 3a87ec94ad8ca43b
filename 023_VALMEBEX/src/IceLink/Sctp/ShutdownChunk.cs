using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Represents a control chunk for shutting down an association (Chunk Type = 7)
    /// </summary>
    internal class ShutdownChunk : ControlChunk
    {
        #region Properties

        /// <summary>
        /// Gets or sets the cumulative TSN ack.
        /// </summary>
        /// <value>
        /// Last received contiguous Transmission Sequence Number (TSN) from a peer Data Chunk that has been acknowledged by
        /// this end of the connection.
        /// </value>
        public long CumulativeTsnAck { get; set; }

        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ShutdownChunk"/> class.
        /// </summary>
        /// <param name='cumulativeTSNAck'>
        /// Last received contiguous Transmission Sequence Number (TSN) from a peer Data Chunk that has been acknowledged by
        /// this end of the connection.
        /// </param>
        public ShutdownChunk (long cumulativeTSNAck)
        {
            Type = ChunkType.Shutdown;
            CumulativeTsnAck = cumulativeTSNAck;
            CanBundleWithDataAndSackChunks = false;
            Unrecognized = false;
        }
        #endregion

        #region Methods

        /// <summary>
        /// Gets the byte array representing this instance.
        /// </summary>
        /// <returns>
        /// A byte array representation of this instance.
        /// </returns>
        public override byte[] GetBytes ()
        {
            return GetBytes (this);
        }

        /// <summary>
        /// Gets the byte array representing the specified chunk.
        /// </summary>
        /// <returns>
        /// A byte array representation of the specified chunk.
        /// </returns>
        /// <param name="chunk">
        /// Chunk to be converted into an array of bytes
        /// </param>
        public static byte[] GetBytes (ShutdownChunk chunk)
        {
            var data = new ByteCollection ();
            data.Add (chunk.Type);
            data.Add ((byte)0); // chunk flags
            // The length is fixed at 8: a 4-byte header followed by the 32-bit cumulative TSN ack.
            data.AddRange (Binary.ToBytes16 (8, false));

            // CumulativeTsnAck (32 bits, unsigned integer)
            data.AddRange (Binary.ToBytes32 (chunk.CumulativeTsnAck, false));

            return data.ToArray ();
        }

        /// <summary>
        /// Parses the inbound byte array data for a Shutdown (SHUTDOWN) Chunk.
        /// </summary>
        /// <returns>
        /// The parsed ShutdownChunk if successful, <c>null</c> otherwise.
        /// </returns>
        /// <param name="bytes">
        /// Bytes containing the Shutdown chunk (TLV) data
        /// </param>
        /// <param name="offsetPlus">
        /// If parsed successfully, this variable will hold the number of bytes to advance
        /// the array for further processing.
        /// </param>
        public static ShutdownChunk ParseBytes (byte[] bytes, out int offsetPlus)
        {
            try
            {
                // Type is implicit to this method being called
                // Length is known because it is fixed/known from the specification
                // Advance is known because it is at a set/known fixed position from the specification

                offsetPlus = 8;

                // Only the 32-bit cumulative ack after the header is read; a buffer shorter than 8
                // bytes throws and leads to null.
                long cumTsnAck = Binary.FromBytes32 (bytes, 4, false);

                return new ShutdownChunk (cumTsnAck);
            }
            catch (Exception)
            {
                offsetPlus = 0;
                // Could be an out of bounds exception if the data was malformed, don't crash
                return null;
            }
        }
        #endregion
    }
}
