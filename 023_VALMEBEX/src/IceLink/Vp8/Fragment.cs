using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Vp8
{
    /// <summary>
    /// Represents a piece of a Vp8 frame.
    /// </summary>
    [ComVisible(true)]
    public class Fragment : VideoFragment
    {
        #region Constructors
        
        public Fragment()
        {
        }

        /// <summary>
        /// Creates an instance of the Fragment class.
        /// </summary>
        /// <param name="header">The header.</param>
        /// <param name="dataBuffer">The data buffer.</param>
        public Fragment(RtpPacketHeader header, DataBuffer dataBuffer)
        {
            // Wrap returns null on malformed input; such packets leave the properties unset.
            var packet = Packet.Wrap(dataBuffer);
            if (packet == null)
            {
                return;
            }

            //set properties
            First = packet.StartOfPartition;
            // The end of a fragment comes from the RTP marker, not from the VP8 descriptor.
            Last = header.Marker;
            Buffer = packet.Payload;
        }

        #endregion
    }
}
