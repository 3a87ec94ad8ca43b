using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media track statistics.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaTrackStats : BaseStats, IEquivalent<MediaTrackStats>
    {
        #region Properties

        /// <summary>
        /// Gets the stopped state.
        /// </summary>
        public bool Stopped { get; internal set; }

        /// <summary>
        /// Gets the detached state.
        /// </summary>
        public bool Detached { get; internal set; }

        /// <summary>
        /// Gets the muted state.
        /// </summary>
        public bool Muted { get; internal set; }

        /// <summary>
        /// Gets the synchronization source for the first RTP.
        /// </summary>
        public long SynchronizationSource { get { var ssrcs = SynchronizationSources; if (ssrcs == null || ssrcs.Length == 0) { return 0; } return ssrcs[0]; } }

        /// <summary>
        /// Gets the synchronization sources for the RTPs.
        /// </summary>
        public long[] SynchronizationSources { get; internal set; }

        /// <summary>
        /// Gets the RTP stream ID for the first RTP.
        /// </summary>
        public string RtpStreamId { get { var ids = RtpStreamIds; if (ids == null || ids.Length == 0) { return null; } return ids[0]; } }

        /// <summary>
        /// Gets the RTP stream IDs for the RTPs.
        /// </summary>
        public string[] RtpStreamIds { get; internal set; }

        /// <summary>
        /// Gets the RTP stream ID for the repair stream for the first RTP.
        /// </summary>
        public string RepairedRtpStreamId { get { var ids = RepairedRtpStreamIds; if (ids == null || ids.Length == 0) { return null; } return ids[0]; } }

        /// <summary>
        /// Gets the RTP stream IDs for the repair streams for the RTPs.
        /// </summary>
        public string[] RepairedRtpStreamIds { get; internal set; }

        /// <summary>
        /// Gets the frame width.
        /// </summary>
        public int FrameWidth { get; internal set; }

        /// <summary>
        /// Gets the frame height.
        /// </summary>
        public int FrameHeight { get; internal set; }

        /// <summary>
        /// Gets the frame rate (frames per sec).
        /// </summary>
        public int FrameRate { get; internal set; }

        /// <summary>
        /// Gets the number of frames sent.
        /// </summary>
        public long FramesSent { get; internal set; }

        /// <summary>
        /// Gets the number of frames received.
        /// </summary>
        public long FramesReceived { get; internal set; }

        /// <summary>
        /// Gets the number of frames dropped.
        /// </summary>
        public long FramesDropped { get; internal set; }

        /// <summary>
        /// Gets the number of frames corrupted.
        /// </summary>
        public long FramesCorrupted { get; internal set; }

        /// <summary>
        /// Gets the number of frames decoded.
        /// </summary>
        public long FramesDecoded { get; internal set; }

        /// <summary>
        /// Gets the number of frames encoded.
        /// </summary>
        public long FramesEncoded { get; internal set; }

        #endregion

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
        public static string ToJson(MediaTrackStats mediaTrack)
        {
            // Unlike the info classes, this output always carries every key, because
            // SerializeProperties writes each property unconditionally.
            return JsonSerializer.SerializeObject(mediaTrack, delegate(MediaTrackStats obj, Dictionary<string, string> jsonObject)
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaTrackStats FromJson(string mediaTrackJson)
        {
            return JsonSerializer.DeserializeObject(mediaTrackJson, delegate()
            {
                return new MediaTrackStats();
            }, delegate(MediaTrackStats obj, string key, string valueJson)
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJsonArray(MediaTrackStats[] mediaTracks)
        {
            return JsonSerializer.SerializeObjectArray(mediaTracks, ToJson);
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaTrackStats[] FromJsonArray(string mediaTracksJson)
        {
            // A null result from DeserializeObjectArray is returned as null, not as an empty
            // array.
            var list = JsonSerializer.DeserializeObjectArray(mediaTracksJson, FromJson);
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
            // Base keys are written first, so a key of the same name set below replaces the base
            // value.
            base.SerializeProperties(jsonObject);

            // Every property is written, including false flags and zero counts. Readers can rely
            // on each key being present, and a value of 0 here is a real reading rather than an
            // unset marker.
            jsonObject["stopped"] = JsonSerializer.SerializeBoolean(Stopped);
            jsonObject["detached"] = JsonSerializer.SerializeBoolean(Detached);
            jsonObject["muted"] = JsonSerializer.SerializeBoolean(Muted);
            // The array is handed to SerializeLongArray as is, whether null or empty.
            jsonObject["ssrcs"] = JsonSerializer.SerializeLongArray(SynchronizationSources);
            jsonObject["frameWidth"] = JsonSerializer.SerializeInteger(FrameWidth);
            jsonObject["frameHeight"] = JsonSerializer.SerializeInteger(FrameHeight);
            jsonObject["frameRate"] = JsonSerializer.SerializeInteger(FrameRate);
            jsonObject["framesSent"] = JsonSerializer.SerializeLong(FramesSent);
            jsonObject["framesReceived"] = JsonSerializer.SerializeLong(FramesReceived);
            jsonObject["framesDecoded"] = JsonSerializer.SerializeLong(FramesDecoded);
            jsonObject["framesDropped"] = JsonSerializer.SerializeLong(FramesDropped);
            jsonObject["framesCorrupted"] = JsonSerializer.SerializeLong(FramesCorrupted);
            jsonObject["framesEncoded"] = JsonSerializer.SerializeLong(FramesEncoded);
        }

        /// <summary>
        /// Deserializes the property.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // The base class sees every key first. Keys not listed in the switch are ignored here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                // .Value throws InvalidOperationException when the JSON value is null. A null for
                // any flag, size, rate or counter key stops the read.
                case "stopped": Stopped = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "detached": Detached = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                case "muted": Muted = JsonSerializer.DeserializeBoolean(valueJson).Value; break;
                // The array is stored as returned. SynchronizationSource then reads its first
                // element, or 0 when the array is null or empty.
                case "ssrcs": SynchronizationSources = JsonSerializer.DeserializeLongArray(valueJson); break;
                case "frameWidth": FrameWidth = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "frameHeight": FrameHeight = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "frameRate": FrameRate = JsonSerializer.DeserializeInteger(valueJson).Value; break;
                case "framesSent": FramesSent = JsonSerializer.DeserializeLong(valueJson).Value; break;
                case "framesReceived": FramesReceived = JsonSerializer.DeserializeLong(valueJson).Value; break;
                case "framesDecoded": FramesDecoded = JsonSerializer.DeserializeLong(valueJson).Value; break;
                case "framesDropped": FramesDropped = JsonSerializer.DeserializeLong(valueJson).Value; break;
                case "framesCorrupted": FramesCorrupted = JsonSerializer.DeserializeLong(valueJson).Value; break;
                case "framesEncoded": FramesEncoded = JsonSerializer.DeserializeLong(valueJson).Value; break;
            }
        }

        #endregion

        /// <summary>
        /// Determines whether two instances are equivalent.
        /// </summary>
        public bool IsEquivalent(MediaTrackStats instance)
        {
            // A null instance is never equivalent.
            if (instance == null) { return false; }
            // Id and the RTP stream ID arrays are not part of this comparison.
            return instance.Stopped == Stopped && instance.Detached == Detached && instance.Muted == Muted && LongArraysEqual(instance.SynchronizationSources, SynchronizationSources) && instance.FrameWidth == FrameWidth && instance.FrameHeight == FrameHeight && instance.FrameRate == FrameRate && instance.FramesSent == FramesSent && instance.FramesReceived == FramesReceived && instance.FramesDecoded == FramesDecoded && instance.FramesDropped == FramesDropped && instance.FramesCorrupted == FramesCorrupted && instance.FramesEncoded == FramesEncoded;
        }

        private static bool LongArraysEqual(long[] a, long[] b)
        {
            if (a == b) { return true; }
            if (a == null || b == null || a.Length != b.Length) { return false; }
            for (var i = 0; i < a.Length; i++)
            {
                if (a[i] != b[i]) { return false; }
            }
            return true;
        }
    }
}
