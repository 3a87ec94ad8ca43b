using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Sdp.Rtp;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Data stream stats.
    /// </summary>
    [ComVisible(true)]
    public class DataStreamStats : StreamStats
    {
        /// <summary>
        /// Number of messages sent.
        /// </summary>
        public long MessagesSent { get; internal set; }

        /// <summary>
        /// Number of bytes sent.
        /// </summary>
        public long BytesSent { get; internal set; }

        /// <summary>
        /// Number of messages received.
        /// </summary>
        public long MessagesReceived { get; internal set; }

        /// <summary>
        /// Number of bytes received.
        /// </summary>
        public long BytesReceived { get; internal set; }

        /// <summary>
        /// The active data channel.
        /// </summary>
        [Obsolete]
        public DataChannelStats DataChannel
        {
            // Obsolete alias that returns the same value as Channel.
            get
            {
                return Channel;
            }
        }

        /// <summary>
        /// The active data channels.
        /// </summary>
        [Obsolete]
        public DataChannelStats[] DataChannels
        {
            get
            {
                // Obsolete alias that returns the same array reference as Channels.
                return Channels;
            }
        }

        /// <summary>
        /// Gets a DataChannelStats object using the specified data channel identifier.
        /// </summary>
        /// <param name="dataChannelId">The active data channel identifier.</param>
        [Obsolete]
        public DataChannelStats GetDataChannel(string dataChannelId)
        {
            // Obsolete alias that forwards to GetChannel with the same identifier.
            return GetChannel(dataChannelId);
        }

        /// <summary>
        /// The active data channel.
        /// </summary>
        public DataChannelStats Channel
        {
            get
            {
                // The first entry of Channels is treated as the active channel.
                return Utility.FirstOrDefault<DataChannelStats>(Channels);
            }
        }

        /// <summary>
        /// The active data channels.
        /// </summary>
        public DataChannelStats[] Channels { get; internal set; }

        /// <summary>
        /// Gets a DataChannelStats object using the specified data channel identifier.
        /// </summary>
        /// <param name="channelId">The active data channel identifier.</param>
        public DataChannelStats GetChannel(string channelId)
        {
            // Channels must be assigned first. It stays null when built by the parameterless path
            // and the JSON had no "channels" key, and iterating a null array throws.
            foreach (var channel in Channels)
            {
                // Ordinal string comparison. If several channels share an id, the first one in
                // array order wins.
                if (channel.Id == channelId)
                {
                    return channel;
                }
            }

            // No channel matched, so the caller gets null rather than an exception.
            return null;
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes an object to JSON.
        /// </summary>
        /// <param name="dataStream">The object.</param>
        public static string ToJson(DataStreamStats dataStream)
        {
            return JsonSerializer.SerializeObject(dataStream, (obj, jsonObject) =>
            {
                // The virtual call runs this class's override, so the base "id" key is written
                // together with the counters and channels.
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Deserializes an object from JSON.
        /// </summary>
        /// <param name="dataStreamJson">The JSON string.</param>
        public static DataStreamStats FromJson(string dataStreamJson)
        {
            return JsonSerializer.DeserializeObject<DataStreamStats>(dataStreamJson, () =>
            {
                // Fresh instance per object. Keys absent from the JSON keep their defaults: zero
                // for the counters and null for Channels.
                return new DataStreamStats();
            }, (obj, jsonKey, jsonValue) => 
            {
                obj.DeserializeProperties(jsonKey, jsonValue);
            });
        }

        /// <summary>
        /// Serializes an object array to JSON.
        /// </summary>
        /// <param name="dataStreams">The object array.</param>
        public static string ToJsonArray(DataStreamStats[] dataStreams)
        {
            return JsonSerializer.SerializeObjectArray(dataStreams, ToJson);
        }
        
        /// <summary>
        /// Deserializes an object array from JSON.
        /// </summary>
        /// <param name="dataStreamsJson">The JSON string.</param>
        public static DataStreamStats[] FromJsonArray(string dataStreamsJson)
        {
            var list = JsonSerializer.DeserializeObjectArray(dataStreamsJson, FromJson);
            // A null list is passed through as null rather than turned into an empty array.
            return list == null ? null : list.ToArray();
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
            jsonObject["messagesSent"] = JsonSerializer.SerializeLong(MessagesSent);
            // The counters are always written, even when zero, so a round trip never loses them.
            jsonObject["bytesSent"] = JsonSerializer.SerializeLong(BytesSent);
            jsonObject["messagesReceived"] = JsonSerializer.SerializeLong(MessagesReceived);
            jsonObject["bytesReceived"] = JsonSerializer.SerializeLong(BytesReceived);
            // Channels is omitted when null, so deserializing the result leaves Channels null.
            if (Channels != null)
            {
                jsonObject["channels"] = DataChannelStats.ToJsonArray(Channels);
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
                case "messagesSent":
                    // .Value throws if the JSON value deserializes to null, so a null counter
                    // fails the whole object.
                    MessagesSent = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "bytesSent":
                    BytesSent = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "messagesReceived":
                    MessagesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "bytesReceived":
                    BytesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
                    break;
                case "channels":
                    // Replaces the whole array. Channels are not merged across keys.
                    Channels = DataChannelStats.FromJsonArray(valueJson);
                    break;
            }
        }

        #endregion
    }
}
