using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Represents a control chunk for acknowledging the shutdown of an association (Chunk Type = 8)
    /// </summary>
    internal class ShutdownAckChunk : ControlChunk
    {
         #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ShutdownAckChunk"/> class.
        /// </summary>
        public ShutdownAckChunk ()
        {
            CanBundleWithDataAndSackChunks = false;
            Type = ChunkType.ShutdownAck;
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
        public static byte[] GetBytes (ShutdownAckChunk chunk)
        {
            // Fixed 4 bytes with no body: type, flags of zero, and a length of 4.
            var data = new ByteCollection ();
            data.Add (chunk.Type);
            data.Add ((byte)0); // chunk flags
            // Inserting at index 2 after two bytes amounts to appending the length.
            data.InsertRange (2, Binary.ToBytes16 (4, false));

            return data.ToArray ();
        }

        /// <summary>
        /// Parses the inbound byte array data for a Shutdown Acknowledgement (SHUTDOWN-ACK) Chunk.
        /// </summary>
        /// <returns>
        /// The parsed ShutdownAckChunk.
        /// </returns>
        /// <param name="bytes">
        /// Bytes containing the Shutdown Acknowledgement chunk (TLV) data
        /// </param>
        /// <param name="offsetPlus">
        /// This variable will hold the number of bytes to advance
        /// the array for further processing.
        /// </param>
        public static ShutdownAckChunk ParseBytes (byte[] bytes, out int offsetPlus)
        {
            // The input is not read; the chunk always takes its fixed 4 bytes.
            offsetPlus = 4;
            return new ShutdownAckChunk ();
        }
        #endregion
    }
}
