/*
 * Holds the stopped, detached and muted flags of one media track as nullable booleans and moves
 * them to and from JSON. The stats constructor copies the three flags from a MediaTrackStats
 * snapshot when there is no earlier one, and otherwise passes each current and previous pair to
 * the inherited ProcessBoolean. The JSON helpers use callbacks into SerializeProperties and
 * DeserializeProperties, which handle the base Info fields first and then these three keys.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media track information.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaTrackInfo : Info
    {
        /// <summary>
        /// Gets or sets the stopped state.
        /// </summary>
        public bool? Stopped { get; set; }

        /// <summary>
        /// Gets or sets the detached state.
        /// </summary>
        public bool? Detached { get; set; }

        /// <summary>
        /// Gets or sets the muted state.
        /// </summary>
        public bool? Muted { get; set; }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public string ToJson()
        {
            // Delegates to the static overload so both forms produce the same text.
            return ToJson(this);
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public MediaTrackInfo()
        {
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public MediaTrackInfo(MediaTrackStats stats, MediaTrackStats lastStats)
        {
            // A null stats throws at this first access; a null lastStats selects the raw-copy
            // branch on each of the three lines below.
            Id = stats.Id;
            // On the first snapshot stats.Detached is a plain bool, so Detached, Muted and Stopped
            // all end up non-null and are written; for example Muted true with no lastStats yields
            // a muted key in the JSON.
            Detached = lastStats == null ? stats.Detached : ProcessBoolean(stats.Detached, lastStats.Detached);
            Muted = lastStats == null ? stats.Muted : ProcessBoolean(stats.Muted, lastStats.Muted);
            Stopped = lastStats == null ? stats.Stopped : ProcessBoolean(stats.Stopped, lastStats.Stopped);
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJson(MediaTrackInfo mediaTrackInfo)
        {
            // The callback runs inside this class, so it can reach the protected
            // SerializeProperties.
            return JsonSerializer.SerializeObject(mediaTrackInfo, delegate(MediaTrackInfo info, Dictionary<string, string> dict)
            {
                info.SerializeProperties(dict);
            });
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaTrackInfo FromJson(string mediaTrackInfoJson)
        {
            // The first callback supplies an empty instance, and the second passes each key and
            // raw JSON value to DeserializeProperties.
            return JsonSerializer.DeserializeObject(mediaTrackInfoJson, delegate()
            {
                return new MediaTrackInfo();
            }, delegate(MediaTrackInfo info, string key, string value)
            {
                info.DeserializeProperties(key, value);
            });
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJsonArray(MediaTrackInfo[] mediaTrackInfos)
        {
            // Each element goes through the static ToJson.
            return JsonSerializer.SerializeObjectArray(mediaTrackInfos, ToJson);
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaTrackInfo[] FromJsonArray(string mediaTrackInfosJson)
        {
            var list = JsonSerializer.DeserializeObjectArray(mediaTrackInfosJson, FromJson);
            // A null list from the serializer is returned as null, not as an empty array.
            if (list == null) { return null; }
            return list.ToArray();
        }

        #region Overrides

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Null flags are omitted, while false is written, which keeps a known false apart from
            // an unknown value.
            if (Stopped != null)
            {
                jsonObject["stopped"] = JsonSerializer.SerializeBoolean(Stopped);
            }
            if (Detached != null)
            {
                jsonObject["detached"] = JsonSerializer.SerializeBoolean(Detached);
            }
            if (Muted != null)
            {
                jsonObject["muted"] = JsonSerializer.SerializeBoolean(Muted);
            }
        }

        /// <summary>
        /// Deserializes the property.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // The base handles its keys first; any other key not listed below is ignored.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                // The nullable result is unwrapped with .Value, so a key whose JSON value
                // deserializes to null throws InvalidOperationException; after a successful read
                // the flag is never null.
                case "stopped": Stopped = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "detached": Detached = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "muted": Muted = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
            }
        }

        #endregion
    }
}
