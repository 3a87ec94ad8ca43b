using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a media sender.
    /// </summary>
    [ComVisible(true)]
    public class MediaSenderInfo : MediaComponentInfo
    {
        /// <summary>
        /// Gets or sets the media source.
        /// </summary>
        public MediaSourceInfo Source
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MediaSenderInfo"/> class.
        /// </summary>
        public MediaSenderInfo()
        {
        }

        /// <summary>
        /// Builds a snapshot from the current stats and the previous ones. lastStats is null for
        /// the first snapshot. stats must be non-null because it is read without a check.
        /// </summary>
        internal MediaSenderInfo(MediaSenderStats stats, MediaSenderStats lastStats)
            : base(stats, lastStats)
        {
            var source = stats.Source;
            // When the stats have no source, Source stays null and no "source" key is written.
            if (source != null)
            {
                // Null is passed when there are no previous stats or they had no source, so
                // MediaSourceInfo gets no earlier values to compare against.
                Source = new MediaSourceInfo(source, (lastStats == null) ? null : lastStats.Source);
            }
        }

        /// <summary>
        /// Converts to JSON representation.
        /// </summary>
        /// <returns>The JSON representation.</returns>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Creates a JSON representation from an instance.
        /// </summary>
        /// <param name="mediaSender">The media sender.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaSenderInfo mediaSender)
        {
            return JsonSerializer.SerializeObject(mediaSender, (info, dict) => info.SerializeProperties(dict));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="mediaSenderJson">The media sender JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaSenderInfo FromJson(string mediaSenderJson)
        {
            // Each key in the JSON is routed through DeserializeProperties on a fresh instance, so
            // keys absent from the JSON keep their defaults.
            return JsonSerializer.DeserializeObject<MediaSenderInfo>(mediaSenderJson, () => new MediaSenderInfo(), (info, key, value) => info.DeserializeProperties(key, value));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="mediaSenders">The media senders.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaSenderInfo[] mediaSenders)
        {
            return JsonSerializer.SerializeObjectArray(mediaSenders, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="mediaSendersJson">The media senders JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaSenderInfo[] FromJsonArray(string mediaSendersJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaSenderInfo>(mediaSendersJson, FromJson);
            // A null result from the array parse is passed on as null, not as an empty array.
            return (array == null) ? null : array.ToArray();
        }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Source is omitted when null, so after a round trip it stays null.
            if (Source != null) 
            {
                jsonObject["source"] = MediaSourceInfo.ToJson(Source);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Base keys are handled first, and only "source" is added here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "source":
                    Source = MediaSourceInfo.FromJson(valueJson);
                    break;
            }
        }
    }
}
