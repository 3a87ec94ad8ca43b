using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents media statistics.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaStats : BaseStats
    {
        /// <summary>
        /// Statistics for the first media track.
        /// </summary>
        public MediaTrackStats Track
        {
            // The first entry of Tracks, for callers that expect a single track.
            get { return Utility.FirstOrDefault(Tracks); }
        }

        /// <summary>
        /// Statistics for the media tracks.
        /// </summary>
        public MediaTrackStats[] Tracks
        {
            get;
            internal set;
        }

        /// <summary>
        /// Returns the track with the specified ID.
        /// </summary>
        public MediaTrackStats GetTrack(string trackId)
        {
            // Returns the first track whose Id equals trackId, or null when none match.
            if (Tracks == null)
            {
                return null;
            }
            foreach (MediaTrackStats stats in Tracks)
            {
                if (stats.Id == trackId)
                {
                    return stats;
                }
            }
            return null;
        }

        /// <summary>
        /// Serializes to JSON.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes to JSON.
        /// </summary>
        public static string ToJson(MediaStats media)
        {
            return JsonSerializer.SerializeObject(media, delegate(MediaStats obj, Dictionary<string, string> jsonObject)
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Deserializes from JSON.
        /// </summary>
        public static MediaStats FromJson(string mediaJson)
        {
            return JsonSerializer.DeserializeObject(mediaJson, delegate()
            {
                return new MediaStats();
            }, delegate(MediaStats obj, string key, string valueJson)
            {
                obj.DeserializeProperties(key, valueJson);
            });
        }

        /// <summary>
        /// Serialize properties to the specified target.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Tracks is written only when set, so after deserializing, a missing "tracks" key
            // leaves it null.
            if (Tracks != null)
            {
                jsonObject["tracks"] = MediaTrackStats.ToJsonArray(Tracks);
            }
        }

        /// <summary>
        /// Deserialize properties from the specified JSON.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

            // A null key matches no case, because a switch on a null string goes to default.
            switch (key)
            {
                case "tracks":
                    Tracks = MediaTrackStats.FromJsonArray(valueJson);
                    break;
                default:
                    break;
            }
        }
    }
}
