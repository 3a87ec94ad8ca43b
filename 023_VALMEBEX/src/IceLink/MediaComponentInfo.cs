/*
 * Builds a change-only snapshot of a media component: the constructor compares current stats with
 * the previous stats and keeps values only where they differ, leaving unchanged parts null. The
 * serialization overrides then write only the non-null parts, so a JSON record carries just what
 * changed since the last stats.
 */
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media component info.
    /// </summary>
    [ComVisible(true)]
    public class MediaComponentInfo : Info
    {
        /// <summary>
        /// Track stats.
        /// </summary>
        public MediaTrackInfo Track { get; set; }

        /// <summary>
        /// Codec stats.
        /// </summary>
        public CodecInfo Codec { get; set; }

        /// <summary>
        /// Synchronization source.
        /// </summary>
        public long? SynchronizationSource { get; set; }

        /// <summary>
        /// Creates a info stats object.
        /// </summary>
        public MediaComponentInfo()
        {
        }

        /// <summary>
        /// Creates a media component info.
        /// </summary>
        /// <param name="stats">The stats.</param>
        /// <param name="lastStats">The last stats.</param>
        public MediaComponentInfo(MediaComponentStats stats, MediaComponentStats lastStats)
        {
            // The id is always copied, even when nothing else changed, so stats must not be null
            // here.
            Id = stats.Id;

            // track
            var trackStats = (lastStats == null) ? stats.Track : Info.ProcessObject(stats.Track, lastStats.Track);
            // trackStats is null when the track is missing or equivalent to the last one; then
            // Track and SynchronizationSource stay null.
            if (trackStats != null)
            {
                var lastTrackStats = (lastStats == null) ? null : lastStats.Track;
                // The source is null when it equals the last value, for example the same value in
                // both snapshots gives null.
                SynchronizationSource = (lastTrackStats == null) ? trackStats.SynchronizationSource : Info.ProcessLong(trackStats.SynchronizationSource, lastTrackStats.SynchronizationSource);
                Track = new MediaTrackInfo(trackStats, lastTrackStats);
            }

            // codec
            var codecStats = (lastStats == null) ? stats.Codec : Info.ProcessObject(stats.Codec, lastStats.Codec);
            if (codecStats != null)
            {
                var lastCodecStats = (lastStats == null) ? null : lastStats.Codec;
                // With no last codec, every field is copied; otherwise each field is null when it
                // matches the old one. For example, ClockRate 90000 both times gives null, and
                // 48000 after 90000 gives 48000. Id is always copied, so a changed codec stays
                // identifiable.
                Codec = new CodecInfo()
                {
                    Id = codecStats.Id,
                    ChannelCount = (lastCodecStats == null) ? codecStats.ChannelCount : Info.ProcessInteger(codecStats.ChannelCount, lastCodecStats.ChannelCount),
                    ClockRate = (lastCodecStats == null) ? codecStats.ClockRate : Info.ProcessInteger(codecStats.ClockRate, lastCodecStats.ClockRate),
                    Name = (lastCodecStats == null) ? codecStats.Name : Info.ProcessString(codecStats.Name, lastCodecStats.Name),
                    Parameters = (lastCodecStats == null) ? codecStats.Parameters : Info.ProcessString(codecStats.Parameters, lastCodecStats.Parameters),
                    PayloadType = (lastCodecStats == null) ? codecStats.PayloadType : Info.ProcessInteger(codecStats.PayloadType, lastCodecStats.PayloadType)
                };
            }
        }

        #region Serialization

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The target object.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // base
            base.SerializeProperties(jsonObject);

            // properties
            if (Track != null)
            {
                // Null members are skipped, so unchanged parts are missing from the JSON rather
                // than written as null.
                jsonObject["track"] = MediaTrackInfo.ToJson(Track);
            }
            if (Codec != null)
            {
                jsonObject["codec"] = CodecInfo.ToJson(Codec);
            }
            if (SynchronizationSource != null)
            {
                jsonObject["synchronizationSource"] = JsonSerializer.SerializeLong(SynchronizationSource);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The source key.</param>
        /// <param name="valueJson">The source JSON string.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // base
            base.DeserializeProperties(key, valueJson);

            // properties
            switch (key)
            {
                case "track":
                    Track = MediaTrackInfo.FromJson(valueJson);
                    break;
                case "codec":
                    Codec = CodecInfo.FromJson(valueJson);
                    break;
                case "synchronizationSource":
                    // The nullable result is kept as it is, with no .Value, so a JSON null leaves
                    // the source null instead of throwing.
                    SynchronizationSource = JsonSerializer.DeserializeLong(valueJson);
                    break;
            }
        }

        #endregion
    }
}
