/*
 * Holds the values that one media stream supplies when its SDP media description is built or
 * matched: identifiers, direction, simulcast settings, send and receive encodings, feedback and
 * FEC policies, formats, bandwidth, and header-extension directions and policies. Apart from the
 * secondary transport address, every property is a plain auto-property with no checks, so callers
 * must set the values they need and can assume no defaults beyond the type's zero values.
 */
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    internal class MediaStreamMediaDescriptionRequirements<TFormat> : MediaDescriptionRequirements where TFormat : MediaFormat<TFormat>
    {
        #region Fields

        /// <summary>
        /// Backing field for LikelySecondaryTransportAddress; null means the getter has not yet
        /// supplied its default.
        /// </summary>
        private TransportAddress _LikelySecondaryTransportAddress;

        #endregion

        #region Properties

        public string LocalDescriptionTrackId { get; set; }

        public string LocalDescriptionMediaId { get; set; }

        public string CanonicalName { get; set; }

        public bool MultiplexingSupported { get; set; }

        public StreamDirection Direction { get; set; }

        public TransportAddress LikelySecondaryTransportAddress
        {
            get
            {
                // The default is created on the first read after the field is null, so assigning
                // null makes the next read return a new default rather than null.
                if (_LikelySecondaryTransportAddress == null)
                {
                    // Fixed literal host and port, so a caller that never sets this property still
                    // gets a non-null address.
                    _LikelySecondaryTransportAddress = new TransportAddress("0.0.0.0", 9);
                }
                return _LikelySecondaryTransportAddress;
            }
            set
            {
                _LikelySecondaryTransportAddress = value;
            }
        }

        public SimulcastMode SimulcastMode { get; set; }

        public int SimulcastDraftVersion { get; set; }

        public EncodingInfo[] SendEncodings { get; set; }

        public EncodingInfo[] ReceiveEncodings { get; set; }

        public int MaxReceiveEncodings { get; set; }

        public RedFecPolicy RedFecPolicy { get; set; }

        public NackPolicy NackPolicy { get; set; }

        public NackPliPolicy NackPliPolicy { get; set; }

        public CcmFirPolicy CcmFirPolicy { get; set; }

        public CcmLrrPolicy CcmLrrPolicy { get; set; }

        public RembPolicy RembPolicy { get; set; }

        public TFormat[] Formats { get; set; }

        public int LocalBandwidth { get; set; }

        internal StreamDirection AbsoluteSenderTimeLocalDirection { get; set; }

        internal StreamDirection SdesMidLocalDirection { get; set; }

        internal StreamDirection SdesRtpStreamIdLocalDirection { get; set; }

        internal StreamDirection SdesRepairedRtpStreamIdLocalDirection { get; set; }

        internal MediaHeaderExtensionPolicy AbsoluteSenderTimePolicy { get; set; }

        internal MediaHeaderExtensionPolicy SdesMidPolicy { get; set; }

        internal MediaHeaderExtensionPolicy SdesRtpStreamIdPolicy { get; set; }

        internal MediaHeaderExtensionPolicy SdesRepairedRtpStreamIdPolicy { get; set; }

        #endregion
    }
}
