using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Matroska
{
    /// <summary>
    /// Represents a Matroska track entry.
    /// </summary>
    [ComVisible(true)]
    public class TrackEntry : Element
    {
        #region Constants

        #region Codecs

        /// <summary>
        /// The codec ID for the VP8 video codec.
        /// </summary>
        public static string Vp8CodecId
        {
            get { return "V_VP8"; }
        }

        /// <summary>
        /// The codec ID for the VP9 video codec.
        /// </summary>
        public static string Vp9CodecId
        {
            get { return "V_VP9"; }
        }

        /// <summary>
        /// The codec ID for the H264 video codec.
        /// </summary>
        public static string H264CodecId
        {
            get { return "V_MPEG4/ISO/AVC"; }
        }

        /// <summary>
        /// The codec ID for the Opus audio codec.
        /// </summary>
        public static string OpusCodecId
        {
            get { return "A_OPUS"; }
        }

        /// <summary>
        /// The codec ID for the PCM audio codecs.
        /// </summary>
        public static string PcmCodecId
        {
            get { return "A_MS/ACM"; }
        }

        /// <summary>
        /// The format tag for the PCMU audio codec.
        /// </summary>
        public static int PcmuFormatTag
        {
            get { return 0x0007; }
        }

        /// <summary>
        /// The format tag for the PCMA audio codec.
        /// </summary>
        public static int PcmaFormatTag
        {
            get { return 0x0006; }
        }

        /// <summary>
        /// The format tag for the G722 audio codec.
        /// </summary>
        public static int G722FormatTag
        {
            get { return 0x028F; }
        }

        #endregion

        #endregion

        #region Local Storage

        #region IDs

        /// <summary>
        /// The ID for this element.
        /// </summary>
        public static byte[] EbmlId
        {
            get { return new byte[] { 0xAE }; }
        }
        
        private static byte[] TrackNumberId = new byte[] { 0xD7 };
        private static byte[] TrackUidId = new byte[] { 0x73, 0xC5 };
        private static byte[] TrackTypeId = new byte[] { 0x83 };
        private static byte[] FlagEnabledId = new byte[] {0xB9};
        private static byte[] FlagDefaultId = new byte[] { 0x88 };
        private static byte[] FlagForcedId = new byte[] { 0x55, 0xAA };
        private static byte[] FlagLacingId = new byte[] { 0x9C };
        private static byte[] MinCacheId = new byte[] { 0x6D, 0xE7 };
        private static byte[] MaxCacheId = new byte[] { 0x6D, 0xF8 };
        private static byte[] DefaultDurationId = new byte[] { 0x23, 0xE3, 0x83 };
        private static byte[] TrackTimecodeScaleId = new byte[] { 0x23, 0x31, 0x4F };
        private static byte[] NameId = new byte[] { 0x53, 0x6E };
        private static byte[] LanguageId = new byte[] { 0x22, 0xB5, 0x9C };
        private static byte[] CodecIdId = new byte[] { 0x86 };
        private static byte[] CodecPrivateId = new byte[] { 0x63, 0xA2 };
        private static byte[] CodecNameId = new byte[] { 0x25, 0x86, 0x88 };
        private static byte[] CodecDelayId = new byte[] { 0x56, 0xAA };
        private static byte[] SeekPreRollId = new byte[] { 0x56, 0xBB };
        private static byte[] AttachmentLinkId = new byte[] { 0x74, 0x46 };

        #endregion

        #endregion

        #region Properties

        /// <summary>
        /// The ID for this element.
        /// </summary>
        public override byte[] Id
        {
            get { return EbmlId; }
        }

        /// <summary>
        /// Gets or sets the track number.
        /// </summary>
        public long TrackNumber { get; set; }

        /// <summary>
        /// Gets or sets the track UID.
        /// </summary>
        public long TrackUid { get; set; }

        /// <summary>
        /// Gets or sets the track type.
        /// </summary>
        public long TrackType { get; set; }

        /// <summary>
        /// Gets or sets whether the track is enabled.
        /// </summary>
        public bool FlagEnabled { get; set; }

        /// <summary>
        /// Gets or sets whether the track should be enabled by default.
        /// </summary>
        public bool FlagDefault { get; set; }

        /// <summary>
        /// Gets or sets whether the track should be forced enabled.
        /// </summary>
        public bool FlagForced { get; set; }

        /// <summary>
        /// Gets or sets whether lacing should be used by the just-in-time muxer.
        /// </summary>
        public bool FlagLacing { get; set; }

        /// <summary>
        /// Gets or sets the minimum cache.
        /// </summary>
        public long MinCache { get; set; }

        /// <summary>
        /// Gets or sets the maximum cache.
        /// </summary>
        public long? MaxCache { get; set; }

        /// <summary>
        /// Gets or sets the default duration.
        /// </summary>
        public long? DefaultDuration { get; set; }

        /// <summary>
        /// Gets or sets the track timecode scale.
        /// </summary>
        public float? TrackTimecodeScale { get; set; }

        /// <summary>
        /// Gets or sets the name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// Gets or sets the language.
        /// </summary>
        public string Language { get; set; }

        /// <summary>
        /// Gets or sets the codec ID.
        /// </summary>
        public string CodecId { get; set; }

        /// <summary>
        /// Gets or sets the codec private.
        /// </summary>
        public byte[] CodecPrivate { get; set; }

        /// <summary>
        /// Gets or sets the codec name.
        /// </summary>
        public string CodecName { get; set; }

        /// <summary>
        /// Gets or sets the codec delay.
        /// </summary>
        public long? CodecDelay { get; set; }

        /// <summary>
        /// Gets or sets the seek pre-roll.
        /// </summary>
        public long? SeekPreRoll { get; set; }

        /// <summary>
        /// Gets or sets the attachment links.
        /// </summary>
        public long[] AttachmentLinks { get; set; }

        /// <summary>
        /// Gets or sets the video.
        /// </summary>
        public Video Video { get; set; }

        /// <summary>
        /// Gets or sets the audio.
        /// </summary>
        public Audio Audio { get; set; }

        /// <summary>
        /// Gets or sets the content encodings.
        /// </summary>
        public ContentEncodings ContentEncodings { get; set; }

        #endregion

        #region Defaults

        /// <summary>
        /// The default value for the flag enabled field.
        /// </summary>
        public static bool DefaultFlagEnabled { get { return true; } }

        /// <summary>
        /// The default value for the flag default field.
        /// </summary>
        public static bool DefaultFlagDefault { get { return true; } }

        /// <summary>
        /// The default value for the flag forced field.
        /// </summary>
        public static bool DefaultFlagForced { get { return false; } }

        /// <summary>
        /// The default value for the flag lacing field.
        /// </summary>
        public static bool DefaultFlagLacing { get { return true; } }

        /// <summary>
        /// The default value for the min cache field.
        /// </summary>
        public static long DefaultMinCache { get { return 0; } }

        /// <summary>
        /// The default value for the language field.
        /// </summary>
        public static string DefaultLanguage { get { return "eng"; } }

        #endregion

        #region Constructors

        /// <summary>
        /// Creates a track entry.
        /// </summary>
        public TrackEntry()
        {
            // Each new entry gets a random UID, so two entries built the same way still differ
            // unless a parsed UID overwrites it.
            TrackUid = LockedRandomizer.NextLong();
            // Flags, cache and language start at their defaults so that a parsed entry lacking
            // these elements keeps the default value, and serialization can skip them when
            // unchanged.
            FlagEnabled = DefaultFlagEnabled;
            FlagDefault = DefaultFlagDefault;
            FlagForced = DefaultFlagForced;
            FlagLacing = DefaultFlagLacing;
            MinCache = DefaultMinCache;
            Language = DefaultLanguage;
        }

        /// <summary>
        /// Creates a track entry from the specified bytes.
        /// </summary>
        /// <param name="bytes">The bytes to use.</param>
        public TrackEntry(byte[] bytes)
            : this()
        {
            // Attachment links may repeat, so they are collected here and copied into an array
            // once parsing ends.
            var attachmentLinks = new List<long>();

            // ReadId and ReadValue both advance position through their out parameter, so each pass
            // consumes one whole ID and value pair.
            var position = 0;
            while (position < bytes.Length)
            {
                // The ID is read first and the value after it, because the value read starts where
                // the ID ends.
                var id = Element.ReadId(bytes, position, out position);
                var value = Element.ReadValue(bytes, position, out position);

                if (Element.Compare(id, TrackNumberId))
                {
                    TrackNumber = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, TrackUidId))
                {
                    TrackUid = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, TrackTypeId))
                {
                    TrackType = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, FlagEnabledId))
                {
                    FlagEnabled = Element.ReadBool(value);
                }
                else if (Element.Compare(id, FlagDefaultId))
                {
                    FlagDefault = Element.ReadBool(value);
                }
                else if (Element.Compare(id, FlagForcedId))
                {
                    FlagForced = Element.ReadBool(value);
                }
                else if (Element.Compare(id, FlagLacingId))
                {
                    FlagLacing = Element.ReadBool(value);
                }
                else if (Element.Compare(id, MinCacheId))
                {
                    MinCache = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, MaxCacheId))
                {
                    MaxCache = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, DefaultDurationId))
                {
                    DefaultDuration = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, TrackTimecodeScaleId))
                {
                    TrackTimecodeScale = Element.ReadFloat(value);
                }
                else if (Element.Compare(id, NameId))
                {
                    Name = Element.ReadUtf8(value);
                }
                else if (Element.Compare(id, LanguageId))
                {
                    Language = Element.ReadString(value);
                }
                else if (Element.Compare(id, CodecIdId))
                {
                    CodecId = Element.ReadString(value);
                }
                else if (Element.Compare(id, CodecPrivateId))
                {
                    // The codec private data is kept as the raw value bytes, with no decoding.
                    CodecPrivate = value;
                }
                else if (Element.Compare(id, CodecNameId))
                {
                    CodecName = Element.ReadUtf8(value);
                }
                else if (Element.Compare(id, CodecDelayId))
                {
                    CodecDelay = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, SeekPreRollId))
                {
                    SeekPreRoll = Element.ReadUnsignedInteger(value);
                }
                else if (Element.Compare(id, AttachmentLinkId))
                {
                    // Each attachment link element adds one entry, so repeats are kept in the
                    // order they appear.
                    attachmentLinks.Add(Element.ReadUnsignedInteger(value));
                }
                else if (Element.Compare(id, Video.EbmlId))
                {
                    // Nested elements are parsed from their own value bytes by the child type's
                    // constructor.
                    Video = new Video(value);
                }
                else if (Element.Compare(id, Audio.EbmlId))
                {
                    Audio = new Audio(value);
                }
                else if (Element.Compare(id, ContentEncodings.EbmlId))
                {
                    ContentEncodings = new ContentEncodings(value);
                }
                else
                {
                    // Unknown IDs are logged and skipped rather than rejected, so parsing goes on
                    // with the next element.
                    Log.Warn("Unrecognized ID in MatroskaTrackEntry: " + BitAssistant.GetHexString(id));
                }
            }

            // With no links parsed, AttachmentLinks stays null, and serialization then writes no
            // link elements.
            if (attachmentLinks.Count > 0)
            {
                AttachmentLinks = new long[attachmentLinks.Count];
                for (var a = 0; a < attachmentLinks.Count; a++)
                {
                    AttachmentLinks[a] = attachmentLinks[a];
                }
            }
        }

        #endregion

        #region Methods

        /// <summary>
        /// Gets the bytes that represent this element.
        /// </summary>
        protected override byte[] GetInnerBytes()
        {
            // An entry without a codec ID produces no inner bytes, since the codec ID is always
            // written below.
            if (CodecId == null)
            {
                return null;
            }

            var stream = new ByteOutputStream();

            // Track number, UID and type are always written, even when they are zero.
            WriteUnsignedInteger(TrackNumber, TrackNumberId, stream);
            WriteUnsignedInteger(TrackUid, TrackUidId, stream);
            WriteUnsignedInteger(TrackType, TrackTypeId, stream);
            // Each flag is written only when it differs from its default, unless
            // WriteDefaultValues forces it out.
            if (WriteDefaultValues || FlagEnabled != DefaultFlagEnabled)
            {
                WriteBool(FlagEnabled, FlagEnabledId, stream);
            }
            if (WriteDefaultValues || FlagDefault != DefaultFlagDefault)
            {
                WriteBool(FlagDefault, FlagDefaultId, stream);
            }
            if (WriteDefaultValues || FlagForced != DefaultFlagForced)
            {
                WriteBool(FlagForced, FlagForcedId, stream);
            }
            if (WriteDefaultValues || FlagLacing != DefaultFlagLacing)
            {
                WriteBool(FlagLacing, FlagLacingId, stream);
            }
            if (WriteDefaultValues || MinCache != DefaultMinCache)
            {
                WriteUnsignedInteger(MinCache, MinCacheId, stream);
            }
            // Nullable fields are written only when they hold a value, and they have no default to
            // compare against.
            if (MaxCache != null)
            {
                WriteUnsignedInteger(MaxCache.Value, MaxCacheId, stream);
            }
            if (DefaultDuration != null)
            {
                WriteUnsignedInteger(DefaultDuration.Value, DefaultDurationId, stream);
            }
            if (TrackTimecodeScale != null)
            {
                WriteFloat(TrackTimecodeScale.Value, TrackTimecodeScaleId, stream);
            }
            if (Name != null)
            {
                WriteUtf8(Name, NameId, stream);
            }
            // Language is written only when it differs from "eng" or defaults are forced, and a
            // null language is never written.
            if (WriteDefaultValues || Language != DefaultLanguage)
            {
                if (Language != null)
                {
                    WriteString(Language, LanguageId, stream);
                }
            }
            WriteString(CodecId, CodecIdId, stream);
            if (CodecPrivate != null)
            {
                Write(CodecPrivate, CodecPrivateId, stream);
            }
            if (CodecName != null)
            {
                WriteUtf8(CodecName, CodecNameId, stream);
            }
            if (CodecDelay != null)
            {
                WriteUnsignedInteger(CodecDelay.Value, CodecDelayId, stream);
            }
            if (SeekPreRoll != null)
            {
                WriteUnsignedInteger(SeekPreRoll.Value, SeekPreRollId, stream);
            }
            if (AttachmentLinks != null)
            {
                // One attachment link element is written per array item, matching how the
                // constructor parses them.
                foreach (var attachmentLink in AttachmentLinks)
                {
                    WriteUnsignedInteger(attachmentLink, AttachmentLinkId, stream);
                }
            }
            if (Video != null)
            {
                // Child elements supply their complete bytes, ID included, so they are appended as
                // they are.
                stream.WriteBuffer(Video.GetBytes());
            }
            if (Audio != null)
            {
                stream.WriteBuffer(Audio.GetBytes());
            }
            if (ContentEncodings != null)
            {
                stream.WriteBuffer(ContentEncodings.GetBytes());
            }

            return stream.ToArray();
        }

        #endregion
    }
}
