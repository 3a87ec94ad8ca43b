using System;

namespace VALMEBEX.IceLink.Sdp.Rtp
{
    /// <summary>
    /// A simulcast stream ID.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class SimulcastStreamId
    {
        /// <summary>
        /// Create a simulcast stream ID.
        /// </summary>
        /// <param name="id">The stream ID.</param>
        public SimulcastStreamId(string id)
            : this(id, false)
        {
        }

        /// <summary>
        /// Create a simulcast stream ID.
        /// </summary>
        /// <param name="id">The stream ID.</param>
        /// <param name="paused">A value indicating whether this stream is paused.</param>
        public SimulcastStreamId(string id, bool paused)
        {
            // Only null is rejected, so an empty id is allowed; a bare "~" parses to an empty
            // paused id.
            if (id == null)
            {
                throw new Exception("Simulcast stream 'ID' cannot be null.");
            }

            Id = id;
            // Paused is fixed once the id is constructed; it is written as the "~" prefix.
            Paused = paused;
        }

        /// <summary>
        /// The stream ID.
        /// </summary>
        public string Id
        {
            get;
            private set;
        }

        /// <summary>
        /// A value indicating whether this stream is paused.
        /// </summary>
        public bool Paused
        {
            get;
            private set;
        }
    }
}
