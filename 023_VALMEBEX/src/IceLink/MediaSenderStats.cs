using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the stats associated with a media sender.
    /// </summary>
    [ComVisible(true)]
    public class MediaSenderStats : MediaComponentStats, IEquivalent<MediaSenderStats>
    {
        /// <summary>
        /// Gets the packets sent.
        /// </summary>
        public long PacketsSent { get; internal set; }

        /// <summary>
        /// Gets the bytes sent.
        /// </summary>
        public long BytesSent { get; internal set; }

        /// <summary>
        /// Gets the round trip time.
        /// </summary>
        public int RoundTripTime { get; internal set; }

        /// <summary>
        /// Gets the media source stats.
        /// </summary>
        public MediaSourceStats Source { get; internal set; }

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
        /// <param name="mediaSender">The media sender stats.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaSenderStats mediaSender)
        {
            // Fields are written through the SerializeProperties chain, base classes first.
            return JsonSerializer.SerializeObject(mediaSender, (obj, jsonObject) => obj.SerializeProperties(jsonObject));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="mediaSenderJson">The media sender JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaSenderStats FromJson(string mediaSenderJson)
        {
            return JsonSerializer.DeserializeObject<MediaSenderStats>(mediaSenderJson, () => new MediaSenderStats(), (obj, key, valueJson) => obj.DeserializeProperties(key, valueJson));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="mediaSenders">The media senders.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaSenderStats[] mediaSenders)
        {
            return JsonSerializer.SerializeObjectArray(mediaSenders, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="mediaSendersJson">The media senders JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaSenderStats[] FromJsonArray(string mediaSendersJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaSenderStats>(mediaSendersJson, FromJson);
            // A null parse result stays null rather than becoming an empty array.
            return (array == null) ? null : array.ToArray();
        }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // The base and media component keys come first, and the sender fields are added after
            // them.
            base.SerializeProperties(jsonObject);

            jsonObject["packetsSent"] = JsonSerializer.SerializeLong(PacketsSent);
            jsonObject["bytesSent"] = JsonSerializer.SerializeLong(BytesSent);
            // RoundTripTime is an int stored under "rtt", and the "rtt" case must read it back
            // with DeserializeInteger.
            jsonObject["rtt"] = JsonSerializer.SerializeInteger(RoundTripTime);

            // Source is omitted when null, so a round trip keeps it null.
            if (Source != null) 
            {
                jsonObject["source"] = MediaSourceStats.ToJson(Source);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "packetsSent":
                    // .Value throws if the value yields no long, so one malformed counter aborts
                    // the read.
                    PacketsSent = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "bytesSent":
                    BytesSent = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "rtt":
                    RoundTripTime = JsonSerializer.DeserializeInteger(valueJson).Value;
                    break;
                case "source":
                    Source = MediaSourceStats.FromJson(valueJson);
                    break;
            }
        }

        /// <summary>
        /// Returns a value indicating whether this instance is equivalent to another instance.
        /// </summary>
        /// <param name="instance">The instance.</param>
        /// <returns>The value.</returns>
        public bool IsEquivalent(MediaSenderStats instance)
        {
            // instance must be non-null because it is dereferenced before any check. Every counter
            // takes part, so a single extra packet makes snapshots differ. For Track, Codec and
            // Source, the same reference (including both null) counts as equal. Otherwise this
            // side must be non-null and the check is delegated, so null here against a value there
            // is not equivalent.
            return (instance.SynchronizationSource == SynchronizationSource) &&
                ((instance.Track == Track) || ((Track != null) && Track.IsEquivalent(instance.Track))) &&
                ((instance.Codec == Codec) || ((Codec != null) && Codec.IsEquivalent(instance.Codec))) &&
                (instance.NackCount == NackCount) &&
                (instance.PliCount == PliCount) &&
                (instance.FirCount == FirCount) &&
                (instance.LrrCount == LrrCount) &&
                (instance.SliCount == SliCount) &&
                (instance.PacketsSent == PacketsSent) &&
                (instance.BytesSent == BytesSent) &&
                (instance.RoundTripTime == RoundTripTime) &&
                ((instance.Source == Source) || ((Source != null) && Source.IsEquivalent(instance.Source)));
        }
    }
}
