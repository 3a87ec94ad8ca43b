using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a media receiver.
    /// </summary>
    [ComVisible(true)]
    public class MediaReceiverInfo : MediaComponentInfo
    {
        /// <summary>
        /// Gets or sets the media sink.
        /// </summary>
        public MediaSinkInfo Sink
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MediaReceiverInfo"/> class.
        /// </summary>
        public MediaReceiverInfo()
        {
        }

        /// <summary>
        /// Builds a snapshot from the current stats and the previous ones. lastStats is null for
        /// the first snapshot. stats must be non-null because it is read without a check.
        /// </summary>
        internal MediaReceiverInfo(MediaReceiverStats stats, MediaReceiverStats lastStats)
            : base(stats, lastStats)
        {
            var sink = stats.Sink;
            // When the stats have no sink, Sink stays null and no "sink" key is written.
            if (sink != null)
            {
                // Null is passed when there are no previous stats or they had no sink, and
                // MediaSinkInfo then treats this as a first snapshot and copies every field.
                Sink = new MediaSinkInfo(sink, (lastStats == null) ? null : lastStats.Sink);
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
        /// <param name="mediaReceiver">The media receiver.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaReceiverInfo mediaReceiver)
        {
            return JsonSerializer.SerializeObject(mediaReceiver, (info, dict) => info.SerializeProperties(dict));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="mediaReceiverJson">The media receiver JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaReceiverInfo FromJson(string mediaReceiverJson)
        {
            // Each key in the JSON is routed through DeserializeProperties on a fresh instance, so
            // keys absent from the JSON keep their defaults.
            return JsonSerializer.DeserializeObject<MediaReceiverInfo>(mediaReceiverJson, () => new MediaReceiverInfo(), (info, key, value) => info.DeserializeProperties(key, value));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="mediaReceivers">The media receivers.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaReceiverInfo[] mediaReceivers)
        {
            return JsonSerializer.SerializeObjectArray(mediaReceivers, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="mediaReceiversJson">The media receivers JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaReceiverInfo[] FromJsonArray(string mediaReceiversJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaReceiverInfo>(mediaReceiversJson, FromJson);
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

            // Sink is omitted when null, so after a round trip it stays null.
            if (Sink != null) 
            {
                jsonObject["sink"] = MediaSinkInfo.ToJson(Sink);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Base keys are handled first, and only "sink" is added here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "sink":
                    Sink = MediaSinkInfo.FromJson(valueJson);
                    break;
            }
        }
    }
}
