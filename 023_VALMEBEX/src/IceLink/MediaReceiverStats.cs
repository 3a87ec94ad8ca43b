using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the stats associated with a media receiver.
    /// </summary>
    [ComVisible(true)]
    public class MediaReceiverStats : MediaComponentStats, IEquivalent<MediaReceiverStats>
    {
        /// <summary>
        /// Gets the packets received.
        /// </summary>
        public long PacketsReceived { get; internal set; }

        /// <summary>
        /// Gets the bytes received.
        /// </summary>
        public long BytesReceived { get; internal set; }

        /// <summary>
        /// Gets the losses.
        /// </summary>
        public long PacketsLost { get; internal set; }

        /// <summary>
        /// Gets the jitter.
        /// </summary>
        public int Jitter { get; internal set; }

        /// <summary>
        /// Gets the discards.
        /// </summary>
        public long PacketsDiscarded { get; internal set; }

        /// <summary>
        /// Gets the duplicates.
        /// </summary>
        public long PacketsDuplicated { get; internal set; }

        /// <summary>
        /// Gets the number of packets repaired with FEC.
        /// </summary>
        public long PacketsRepaired { get; internal set; }

        /// <summary>
        /// Gets the media sink stats.
        /// </summary>
        public MediaSinkStats Sink { get; internal set; }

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
        /// <param name="mediaReceiver">The media receiver stats.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaReceiverStats mediaReceiver)
        {
            // Fields are written through the SerializeProperties chain, base classes first.
            return JsonSerializer.SerializeObject(mediaReceiver, (obj, jsonObject) => obj.SerializeProperties(jsonObject));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="mediaReceiverJson">The media receiver JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaReceiverStats FromJson(string mediaReceiverJson)
        {
            return JsonSerializer.DeserializeObject<MediaReceiverStats>(mediaReceiverJson, () => new MediaReceiverStats(), (obj, key, valueJson) => obj.DeserializeProperties(key, valueJson));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="mediaReceivers">The media receivers.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaReceiverStats[] mediaReceivers)
        {
            return JsonSerializer.SerializeObjectArray(mediaReceivers, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="mediaReceiversJson">The media receivers JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaReceiverStats[] FromJsonArray(string mediaReceiversJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaReceiverStats>(mediaReceiversJson, FromJson);
            // A null parse result stays null rather than becoming an empty array.
            return (array == null) ? null : array.ToArray();
        }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            // The base and media component keys come first, and the receiver counters are added
            // after them.
            base.SerializeProperties(jsonObject);

            jsonObject["packetsReceived"] = JsonSerializer.SerializeLong(PacketsReceived);
            jsonObject["bytesReceived"] = JsonSerializer.SerializeLong(BytesReceived);
            jsonObject["packetsLost"] = JsonSerializer.SerializeLong(PacketsLost);
            // Jitter is an int, so it uses the integer serializer, and the "jitter" case must read
            // it back with DeserializeInteger.
            jsonObject["jitter"] = JsonSerializer.SerializeInteger(Jitter);
            jsonObject["packetsDiscarded"] = JsonSerializer.SerializeLong(PacketsDiscarded);
            jsonObject["packetsDuplicated"] = JsonSerializer.SerializeLong(PacketsDuplicated);
            jsonObject["packetsRepaired"] = JsonSerializer.SerializeLong(PacketsRepaired);

            // Sink is omitted when null, so a round trip keeps it null.
            if (Sink != null)
            {
                jsonObject["sink"] = MediaSinkStats.ToJson(Sink);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Base classes see every key first, and unmatched keys are ignored.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "packetsReceived":
                    // .Value throws if the value yields no long, so one malformed counter aborts
                    // the read.
                    PacketsReceived = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "bytesReceived":
                    BytesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "packetsLost":
                    PacketsLost = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "jitter":
                    Jitter = JsonSerializer.DeserializeInteger(valueJson).Value;
                    break;
                case "packetsDiscarded":
                    PacketsDiscarded = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "packetsDuplicated":
                    PacketsDuplicated = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "packetsRepaired":
                    PacketsRepaired = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "sink":
                    // A nested sink is parsed in full through MediaSinkStats, including its own
                    // keys.
                    Sink = MediaSinkStats.FromJson(valueJson);
                    break;
            }
        }

        /// <summary>
        /// Returns a value indicating whether this instance is equivalent to another instance.
        /// </summary>
        /// <param name="instance">The instance.</param>
        /// <returns>The value.</returns>
        public bool IsEquivalent(MediaReceiverStats instance)
        {
            // instance must be non-null because it is dereferenced before any check. Every counter
            // takes part, so two snapshots that differ by a single packet are not equivalent.
            // RtpStreamId and RepairedRtpStreamId are not compared. For Track, Codec and Sink, the
            // same reference (including both null) counts as equal. Otherwise this side must be
            // non-null and the check is delegated, so null here against a value there is not
            // equivalent.
            return (instance.SynchronizationSource == SynchronizationSource) &&
                ((instance.Track == Track) || ((Track != null) && Track.IsEquivalent(instance.Track))) &&
                ((instance.Codec == Codec) || ((Codec != null) && Codec.IsEquivalent(instance.Codec))) &&
                (instance.NackCount == NackCount) &&
                (instance.PliCount == PliCount) &&
                (instance.FirCount == FirCount) &&
                (instance.LrrCount == LrrCount) &&
                (instance.SliCount == SliCount) &&
                (instance.PacketsReceived == PacketsReceived) &&
                (instance.BytesReceived == BytesReceived) &&
                (instance.PacketsLost == PacketsLost) &&
                (instance.Jitter == Jitter) &&
                (instance.PacketsDiscarded == PacketsDiscarded) &&
                (instance.PacketsDuplicated == PacketsDuplicated) &&
                (instance.PacketsRepaired == PacketsRepaired) &&
                ((instance.Sink == Sink) || ((Sink != null) && Sink.IsEquivalent(instance.Sink)));
        }
    }
}
