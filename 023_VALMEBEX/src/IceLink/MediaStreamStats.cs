using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media stream statistics.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaStreamStats : StreamStats
    {
        /// <summary>
        /// Gets the direction.
        /// </summary>
        public StreamDirection Direction { get; internal set; }

        /// <summary>
        /// Gets the statistics for the first media sender.
        /// </summary>
        public MediaSenderStats Sender { get { var senders = Senders; if (senders == null || senders.Length == 0) { return null; } return senders[0]; } }

        /// <summary>
        /// Gets the statistics for the media senders.
        /// </summary>
        public MediaSenderStats[] Senders { get; internal set; }

        /// <summary>
        /// Gets the statistics for the first media receiver.
        /// </summary>
        public MediaReceiverStats Receiver { get { var receivers = Receivers; if (receivers == null || receivers.Length == 0) { return null; } return receivers[0]; } }

        /// <summary>
        /// Gets the statistics for the media receivers.
        /// </summary>
        public MediaReceiverStats[] Receivers { get; internal set; }

        #region Json

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJson(MediaStreamStats mediaStream)
        {
            // Only the keys written by SerializeProperties end up in the object, including the
            // base class's keys.
            return JsonSerializer.SerializeObject(mediaStream, delegate(MediaStreamStats obj, Dictionary<string, string> jsonObject)
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaStreamStats FromJson(string mediaStreamJson)
        {
            return JsonSerializer.DeserializeObject(mediaStreamJson, delegate()
            {
                return new MediaStreamStats();
            }, delegate(MediaStreamStats obj, string key, string valueJson)
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJsonArray(MediaStreamStats[] mediaStreams)
        {
            return JsonSerializer.SerializeObjectArray(mediaStreams, ToJson);
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaStreamStats[] FromJsonArray(string mediaStreamsJson)
        {
            // A null result from DeserializeObjectArray is returned as null, not as an empty
            // array.
            var list = JsonSerializer.DeserializeObjectArray(mediaStreamsJson, FromJson);
            if (list == null) { return null; }
            return list.ToArray();
        }

        #endregion

        #region Overrides

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Direction is always written, even at its default enum value, unlike the optional
            // arrays below.
            jsonObject["direction"] = JsonSerializer.SerializeString(StreamDirectionHelper.DirectionToString(Direction));

            // A null Senders or Receivers array writes no key and reads back as null. Sender and
            // Receiver then also return null.
            if (Senders != null)
            {
                jsonObject["senders"] = MediaSenderStats.ToJsonArray(Senders);
            }
            if (Receivers != null)
            {
                jsonObject["receivers"] = MediaReceiverStats.ToJsonArray(Receivers);
            }
        }

        /// <summary>
        /// Deserializes the property.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // The base class handles its own keys first. Keys not listed in the switch are ignored
            // here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                // The string is mapped back with DirectionFromString, which pairs with the
                // DirectionToString call used when writing.
                case "direction": Direction = StreamDirectionHelper.DirectionFromString(JsonSerializer.DeserializeString(valueJson)); break;
                case "senders": Senders = MediaSenderStats.FromJsonArray(valueJson); break;
                case "receivers": Receivers = MediaReceiverStats.FromJsonArray(valueJson); break;
            }
        }

        #endregion
    }
}
