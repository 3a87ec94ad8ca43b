using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Contains connection stats.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class ConnectionStats : BaseStats
    {
        /// <summary>
        /// The external connection ID.
        /// </summary>
        public string ExternalId { get; set; }

        /// <summary>
        /// The connection state.
        /// </summary>
        public ConnectionState State { get; set; }

        /// <summary>
        /// The media stream, or null of no media streams are negotiated.
        /// </summary>
        public MediaStreamStats MediaStream
        {
            get
            {
                // Returns the first media stream in array order, or null when MediaStreams is null
                // or empty.
                return Utility.FirstOrDefault(MediaStreams);
            }
        }

        /// <summary>
        /// The negotiated media streams.
        /// </summary>
		public MediaStreamStats[] MediaStreams { get; internal set; }

        /// <summary>
        /// The audio stream, or null of no audio streams are negotiated.
        /// </summary>
        public MediaStreamStats AudioStream
        {
            get
            {
                return Utility.FirstOrDefault(AudioStreams);
            }
        }

        /// <summary>
        /// The negotiated audio streams.
        /// </summary>
        public MediaStreamStats[] AudioStreams
        {
            get
            {
                // A fresh array is built on every read, so callers may modify it without affecting
                // MediaStreams.
                var audioStreams = new List<MediaStreamStats>();
                // The property is read once into a local so the null check and the loop see the
                // same array.
                var mediaStreams = MediaStreams;
                if (mediaStreams != null)
                {
                    foreach (var mediaStream in mediaStreams)
                    {
                        // Streams of any type other than Audio are skipped; an empty array is
                        // returned, never null.
                        if (mediaStream.Type == StreamType.Audio)
                            audioStreams.Add(mediaStream);
                    }
                }
                return audioStreams.ToArray();
            }
        }

        /// <summary>
        /// The video stream, or null of no video streams are negotiated.
        /// </summary>
		public MediaStreamStats VideoStream
        {
            get
            {
                // VideoStream is the first video entry by position in MediaStreams, not by ID.
                return Utility.FirstOrDefault(VideoStreams);
            }
        }

        /// <summary>
        /// The negotiated video streams.
        /// </summary>
        public MediaStreamStats[] VideoStreams
        {
            get
            {
                var videoStreams = new List<MediaStreamStats>();
                var mediaStreams = MediaStreams;
                if (mediaStreams != null)
                {
                    foreach (var mediaStream in mediaStreams)
                    {
                        if (mediaStream.Type == StreamType.Video)
                            videoStreams.Add(mediaStream);
                    }
                }
                return videoStreams.ToArray();
            }
        }

		/// <summary>
		/// The negotiated data stream, or null of if a data stream is not negotiated.
		/// </summary>
		public DataStreamStats DataStream { get; internal set; }

        /// <summary>
        /// A list of the stream stats for the negotiated streams.
        /// </summary>
        public StreamStats[] Streams
        {
            get
            {
                var streams = new List<StreamStats>();
                var mediaStreams = MediaStreams;
                if (mediaStreams != null)
                {
                    foreach (var mediaStream in mediaStreams)
                    {
                        // Media streams come first, in their own order, and the data stream, if
                        // any, is always last.
                        streams.Add(mediaStream);
                    }
                }
				var dataStream = DataStream;
                if (dataStream != null) streams.Add(dataStream);
                return streams.ToArray();
            }
        }

        /// <summary>
        /// Whether or not any stream of the connection is relayed.
        /// </summary>
        public bool IsRelayed
        {
            get
            {
                // Streams never returns null, so the null check only guards against future changes
                // to it.
                var streams = Streams;
                if (streams != null)
                {
                    foreach (var stream in streams)
                    {
                        // One relayed stream is enough; a connection with no streams reports
                        // false.
                        if (stream.IsRelayed)
                            return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Whether or not any stream of the connection is reflexive.
        /// </summary>
        public bool IsReflexive
        {
            get
            {
                var streams = Streams;
                if (streams != null)
                {
                    foreach (var stream in streams)
                    {
                        // These three flags are independent: a connection with mixed streams can
                        // be relayed, reflexive and host at once.
                        if (stream.IsReflexive)
                            return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Whether or not any stream of the connection is host-to-host.
        /// </summary>
        public bool IsHost
        {
            get
            {
                var streams = Streams;
                if (streams != null)
                {
                    foreach (var stream in streams)
                    {
                        if (stream.IsHost)
                            return true;
                    }
                }
                return false;
            }
        }

        /// <summary>
        /// Gets the media stream by ID.
        /// </summary>
        public MediaStreamStats GetMediaStream(string mediaStreamId)
        {
            var mediaStreams = MediaStreams;
            if (mediaStreams == null)
                return null;

            foreach (var mediaStream in mediaStreams)
            {
                // IDs are compared by exact ordinal string value; the first match wins if IDs
                // repeat, and a null ID matches a null argument.
                if (mediaStream.Id == mediaStreamId)
                    return mediaStream;
            }
            return null;
        }

        /// <summary>
        /// Converts the object to a JSON string.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Converts the object to a JSON string.
        /// </summary>
        public static string ToJson(ConnectionStats connection)
        {
            return JsonSerializer.SerializeObject(connection, (obj, jsonObject) =>
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Converts the JSON string to an object.
        /// </summary>
        public static ConnectionStats FromJson(string connectionJson)
        {
            return JsonSerializer.DeserializeObject(connectionJson, () =>
            {
                return new ConnectionStats();
            }, (obj, key, valueJson) =>
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        /// <summary>
        /// Serializes the properties to the specified JSON dictionary.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);
			if (ExternalId != null) { jsonObject["externalId"] = JsonSerializer.SerializeString(ExternalId); }
			// State is always written; an unlisted enum value gives null, which is then serialized
			// as a JSON null string.
			jsonObject["state"] = JsonSerializer.SerializeString(this.StateToString(State));
			// Only MediaStreams and DataStream are written; the derived Audio, Video and Streams
			// views are rebuilt from them on read.
			if (MediaStreams != null) { jsonObject["mediaStreams"] = MediaStreamStats.ToJsonArray(MediaStreams); }
			if (DataStream != null) { jsonObject["dataStream"] = DataStreamStats.ToJson(DataStream); }
        }

        /// <summary>
        /// Deserializes a property to the object.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "externalId":
                    ExternalId = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "state":
                    // An unknown or missing state string falls back to New rather than failing.
                    State = StateFromString(JsonSerializer.DeserializeString(valueJson));
                    break;
                case "mediaStreams":
					MediaStreams = MediaStreamStats.FromJsonArray(valueJson);
                    break;
				case "dataStream":
					DataStream = DataStreamStats.FromJson(valueJson);
					break;
            }
        }

        private string StateToString(ConnectionState state)
        {
            switch (state)
            {
                case ConnectionState.New:
                    return "new";
                case ConnectionState.Initializing:
                    return "initializing";
                case ConnectionState.Connecting:
                    return "connecting";
                case ConnectionState.Connected:
                    return "connected";
                case ConnectionState.Failing:
                    return "failing";
                case ConnectionState.Failed:
                    return "failed";
                case ConnectionState.Closing:
                    return "closing";
                case ConnectionState.Closed:
                    return "closed";
                default:
                    return null;
            }
        }

        private ConnectionState StateFromString(string stateString)
        {
            if (stateString != null)
            {
	            switch (stateString)
	            {
		            case "new":
		                return ConnectionState.New;
		            case "initializing":
		                return ConnectionState.Initializing;
		            case "connecting":
		                return ConnectionState.Connecting;
		            case "connected":
		                return ConnectionState.Connected;
		            case "failing":
		                return ConnectionState.Failing;
		            case "failed":
		                return ConnectionState.Failed;
		            case "closing":
		                return ConnectionState.Closing;
		            case "closed":
		                return ConnectionState.Closed;
	            }
            }

            // New is the fallback for null and for any string not matched above, so a round trip
            // of an unknown state yields New.
            return ConnectionState.New;
        }
    }
}
