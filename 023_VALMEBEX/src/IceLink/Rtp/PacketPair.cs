namespace VALMEBEX.IceLink.Rtp
{
    /// <summary>
    /// Contains a filled-out RtpHeader and the associated payload
    /// </summary>
    internal class PacketPair
    {
        public RtpPacketHeader Header { get; private set; }
        public DataBuffer Payload { get; private set; }

        public PacketPair(RtpPacketHeader header,
            DataBuffer payload)
        {
            Header = header;
            Payload = payload;
        }

        /// <summary>
        /// Gets the combined size.
        /// </summary>
        /// <value>
        /// The combined size.
        /// </value>
        /// <remarks>
        /// Includes RTP packet header and payload but not underlying UDP frame header.
        /// </remarks>
        public int CombinedSize
        {
            get
            {
                // A null payload counts as zero bytes; the header length is always added.
                return ((Header.CalculateHeaderLength() + ((Payload == null) ? 0 : Payload.Length)));
            }
        }
    }
}
