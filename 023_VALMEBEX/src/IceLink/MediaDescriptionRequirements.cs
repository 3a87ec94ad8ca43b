using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// What every stream hands its description manager when an SDP media section is created or
    /// processed.
    /// </summary>
    internal abstract class MediaDescriptionRequirementsBase
    {
        public StreamType StreamType { get; set; }

        public string StreamId { get; set; }

        public bool Disabled { get; set; }

        public BundlePolicy BundlePolicy { get; set; }
    }

    /// <summary>
    /// The transport side of a media section: ICE, DTLS/SDES and the address for the m= line.
    /// </summary>
    internal class MediaDescriptionRequirements : MediaDescriptionRequirementsBase
    {
        private TransportAddress _LikelyTransportAddress;
        private Candidate[] _IceCandidates = new Candidate[0];

        public IcePolicy IcePolicy { get; set; }

        public bool UseIce
        {
            get { return IcePolicy != IcePolicy.Disabled; }
        }

        public IceParameters LocalIceParameters { get; set; }

        public string MediaStreamIdentifier { get; set; }

        /// <summary>
        /// The address for the connection line and the m= port; the discard address
        /// 0.0.0.0:9 until a local candidate is known.
        /// </summary>
        public TransportAddress LikelyTransportAddress
        {
            get
            {
                if (_LikelyTransportAddress == null)
                {
                    _LikelyTransportAddress = new TransportAddress("0.0.0.0", 9);
                }
                return _LikelyTransportAddress;
            }
            set { _LikelyTransportAddress = value; }
        }

        public Candidate[] IceCandidates
        {
            get { return _IceCandidates; }
            set { _IceCandidates = value ?? new Candidate[0]; }
        }

        public bool UseDtls { get; set; }

        public bool UseSdes { get; set; }

        public EncryptionPolicy EncryptionPolicy { get; set; }

        public EncryptionMode[] EncryptionModes { get; set; }

        public SdesPolicy SdesPolicy { get; set; }

        public DtlsParameters DtlsParameters { get; set; }
    }

    /// <summary>
    /// Requirements of an SCTP data section.
    /// </summary>
    internal class DataStreamMediaDescriptionRequirements : MediaDescriptionRequirements
    {
        public int SctpPort { get; set; }

        public long MaxMessageSize { get; set; }
    }

    /// <summary>
    /// The part of SDP handling that every description manager shares.
    /// </summary>
    internal abstract class MediaDescriptionManagerBase
    {
        /// <summary>
        /// The index of the media section last processed.
        /// </summary>
        public int Index { get; private set; }

        public virtual Error ProcessSdpMediaDescription(MediaDescriptionRequirementsBase mediaRequirements, Sdp.Message sdpMessage, int index, bool isLocalDescription, bool isRenegotiation, bool isOffer)
        {
            Index = index;
            return null;
        }
    }

    public abstract partial class Stream
    {
        /// <summary>
        /// The ICE policy of the owning connection.
        /// </summary>
        internal IcePolicy IcePolicy { get; set; } = IcePolicy.Required;

        /// <summary>
        /// Copies the stream's own settings into the requirements of its media section.
        /// </summary>
        internal void PopulateProperties(MediaDescriptionRequirements requirements)
        {
            requirements.StreamType = Type;
            requirements.StreamId = Id;
            requirements.Disabled = Disabled;
            requirements.IcePolicy = IcePolicy;
            requirements.LocalIceParameters = LocalIceParameters;
            requirements.MediaStreamIdentifier = MediaStreamIdentification;
            requirements.UseDtls = UseDtls;
            requirements.UseSdes = UseSdes;
            requirements.EncryptionPolicy = EncryptionPolicy;
            requirements.EncryptionModes = EncryptionModes;
            requirements.SdesPolicy = SdesPolicy;
            requirements.DtlsParameters = LocalDtlsParameters;
            var candidates = LocalCandidates;
            requirements.IceCandidates = candidates;
            foreach (var candidate in candidates)
            {
                var attribute = candidate.SdpCandidateAttribute;
                if (attribute != null && attribute.ComponentId == 1)
                {
                    requirements.LikelyTransportAddress = new TransportAddress(attribute.ConnectionAddress, attribute.Port);
                    break;
                }
            }
        }
    }
}
