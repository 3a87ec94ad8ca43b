using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Represents a control chunk for completing a connection shutdown (Chunk Type = 14)
    /// </summary>
    internal class ShutdownCompleteChunk : ControlChunk
    {
        #region Properties

        /// <summary>
        /// Gets or sets a value indicating whether the verification tag is reflected or not.
        /// </summary>
        /// <value>
        /// A value indicating whether the verification tag is reflected or not (default = not reflected).
        /// </value>
        public bool VerificationTagReflected { get; set; }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="ShutdownCompleteChunk"/> class.
        /// </summary>
        /// <param name='verificationTagReflected'>
        /// indicates the peer's verification tag is reflected or not
        /// </param>
        public ShutdownCompleteChunk (bool verificationTagReflected)
        {
            CanBundleWithDataAndSackChunks = false;
            Type = ChunkType.ShutdownComplete;
            VerificationTagReflected = verificationTagReflected;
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
        public static byte[] GetBytes (ShutdownCompleteChunk chunk)
        {
            var data = new ByteCollection ();
            data.Add (chunk.Type);
            // Flag bit 0 carries VerificationTagReflected.
            data.Add ((byte)(chunk.VerificationTagReflected ? 1 : 0));
            data.InsertRange (2, Binary.ToBytes16 (4, false));

            return data.ToArray ();
        }

        /// <summary>
        /// Parses the inbound byte array data for a Shutdown Complete (SHUTDOWN-COMPLETE) Chunk.
        /// </summary>
        /// <returns>
        /// The parsed ShutdownCompleteChunk if successful, <c>null</c> otherwise.
        /// </returns>
        /// <param name="bytes">
        /// Bytes containing the Shutdown Complete chunk (TLV) data
        /// </param>
        /// <param name="offsetPlus">
        /// If parsed successfully, this variable will hold the number of bytes to advance
        /// the array for further processing.
        /// </param>
        public static ShutdownCompleteChunk ParseBytes (byte[] bytes, out int offsetPlus)
        {
            try
            {
                var reflected = false;
                // Only a flags byte equal to exactly 1 counts as reflected; any other value,
                // including other bits set, reads as false.
                if (bytes[1] == 1)
                {
                    reflected = true;
                }

                // Type is implicit to this method being called
                // Length is known because it is fixed/known from the specification
                // Advance is known because it is at a set/known fixed position from the specification
                offsetPlus = 4;

                return new ShutdownCompleteChunk (reflected);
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
