using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the stats associated with a media component.
    /// </summary>
    [ComVisible(true)]
    public abstract class MediaComponentStats : BaseStats
    {
        /// <summary>
        /// Gets or sets the synchronization source.
        /// </summary>
        public long SynchronizationSource { get; set; }

        /// <summary>
        /// Gets or sets the RTP stream ID.
        /// It is somewhat similar to SSRC, but this id is encoded into the RTP header extension.
        /// </summary>
        public string RtpStreamId { get; set; }

        /// <summary>
        /// Gets or sets the repaired RTP stream ID.
        /// </summary>
        public string RepairedRtpStreamId { get; set; }

        /// <summary>
        /// Gets or sets the media track stats.
        /// </summary>
        public MediaTrackStats Track { get; set; }

        /// <summary>
        /// Gets or sets the codec stats.
        /// </summary>
        public CodecStats Codec { get; set; }

        /// <summary>
        /// Gets or sets the nack count.
        /// </summary>
        public long NackCount { get; set; }

        /// <summary>
        /// Gets or sets the sli count.
        /// </summary>
        public long SliCount { get; set; }

        /// <summary>
        /// Gets or sets the pli count.
        /// </summary>
        public long PliCount { get; set; }

        /// <summary>
        /// Gets or sets the fir count.
        /// </summary>
        public long FirCount { get; set; }

        /// <summary>
        /// Gets or sets the lrr count.
        /// </summary>
        public long LrrCount { get; set; }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // Base keys are written first and this class adds its own to the same dictionary, so
            // reusing a base key name here would replace the base value.
            base.SerializeProperties(jsonObject);

            // These three are written on every call whatever their value, unlike Track and Codec
            // below.
            jsonObject["ssrc"] = JsonSerializer.SerializeLong(SynchronizationSource);
            jsonObject["rid"] = JsonSerializer.SerializeString(RtpStreamId);
            jsonObject["rrid"] = JsonSerializer.SerializeString(RepairedRtpStreamId);

            // Nested stats are written only when present. On read, a missing key leaves the
            // property null.
            if (Track != null)
            {
                jsonObject["track"] = MediaTrackStats.ToJson(Track);
            }
            if (Codec != null)
            {
                jsonObject["codec"] = CodecStats.ToJson(Codec);
            }

            // These key names form the wire format and must match the cases in
            // DeserializeProperties.
            jsonObject["nackCount"] = JsonSerializer.SerializeLong(NackCount);
            jsonObject["pliCount"] = JsonSerializer.SerializeLong(PliCount);
            jsonObject["firCount"] = JsonSerializer.SerializeLong(FirCount);
            jsonObject["lrrCount"] = JsonSerializer.SerializeLong(LrrCount);
            jsonObject["sliCount"] = JsonSerializer.SerializeLong(SliCount);
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Every key is offered to the base first. Keys that match no case below are ignored.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "ssrc":
                    // If DeserializeLong yields no value, .Value throws InvalidOperationException,
                    // so one malformed number fails the whole read.
                    SynchronizationSource = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "rid":
                    RtpStreamId = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "rrid":
                    RepairedRtpStreamId = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "track":
                    Track = MediaTrackStats.FromJson(valueJson);
                    break;
                case "codec":
                    Codec = CodecStats.FromJson(valueJson);
                    break;
                case "nackCount":
                    // The counters follow the same rule: a value that yields no long throws rather
                    // than leaving zero.
                    NackCount = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "pliCount":
                    PliCount = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "firCount":
                    FirCount = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "lrrCount":
                    LrrCount = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "sliCount":
                    SliCount = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
            }
        }
    }
}
