/*
 * Builds and carries a description of one media source, either filled from a current
 * MediaSourceStats snapshot weighed against an earlier one, or read back from JSON. The stats
 * constructor copies each value straight across on the first snapshot, and on later ones routes
 * each value together with its previous value through the inherited ProcessString or
 * ProcessBoolean. Serialization goes through the shared JsonSerializer with callbacks into
 * SerializeProperties and DeserializeProperties, which handle the base Info fields first and then
 * the fields declared here; null or empty values are left out of the JSON.
 */
using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Media source information.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaSourceInfo : Info
    {
        /// <summary>
        /// Gets or sets the tag.
        /// </summary>
        public string Tag { get; set; }

        /// <summary>
        /// Gets or sets the label.
        /// </summary>
        public string Label { get; set; }

        /// <summary>
        /// Gets or sets the muted state.
        /// </summary>
        public bool? Muted { get; set; }

        /// <summary>
        /// Gets or sets the input ID.
        /// </summary>
        public string InputId { get; set; }

        /// <summary>
        /// Gets or sets the input name.
        /// </summary>
        public string InputName { get; set; }

        /// <summary>
        /// Gets or sets the output format.
        /// </summary>
        public FormatInfo OutputFormat { get; set; }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        public MediaSourceInfo()
        {
        }

        /// <summary>
        /// Creates a new instance.
        /// </summary>
        internal MediaSourceInfo(MediaSourceStats stats, MediaSourceStats lastStats)
        {
            // A null lastStats marks the first snapshot, and then each field below takes the raw
            // value from stats with no comparison.
            var isInit = lastStats == null;

            // Id is copied on every path; a null stats throws here before any other field is set.
            Id = stats.Id;
            // On later snapshots the current and previous tag both go to ProcessString, and its
            // result is what gets stored and later serialized.
            Tag = isInit ? stats.Tag : ProcessString(stats.Tag, isInit ? null : lastStats.Tag);
            Label = isInit ? stats.Label : ProcessString(stats.Label, isInit ? null : lastStats.Label);
            Muted = isInit ? stats.Muted : ProcessBoolean(stats.Muted, lastStats.Muted);
            InputId = isInit ? stats.InputId : ProcessString(stats.InputId, lastStats.InputId);
            InputName = isInit ? stats.InputName : ProcessString(stats.InputName, lastStats.InputName);
            // OutputFormat stays null unless stats has a format that is either on the first
            // snapshot or not equivalent to the previous one; since SerializeProperties skips a
            // null OutputFormat, an unchanged format is left out of the JSON.
            if (stats.OutputFormat != null && (isInit || !stats.OutputFormat.IsEquivalent(lastStats.OutputFormat)))
            {
                // Only name, clock rate and channel count are carried into a new FormatInfo; no
                // other member of the stats format is copied.
                OutputFormat = new FormatInfo(stats.OutputFormat.Name, stats.OutputFormat.ClockRate, stats.OutputFormat.ChannelCount);
            }
        }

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
        public static string ToJson(MediaSourceInfo mediaSourceInfo)
        {
            // The callback runs inside this class, so it can call the protected
            // SerializeProperties, which fills the dictionary with key and JSON-text pairs.
            return JsonSerializer.SerializeObject(mediaSourceInfo, delegate(MediaSourceInfo info, Dictionary<string, string> dict)
            {
                info.SerializeProperties(dict);
            });
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaSourceInfo FromJson(string mediaSourceInfoJson)
        {
            // The first callback supplies an empty instance, and the second routes each key with
            // its raw JSON value into DeserializeProperties.
            return JsonSerializer.DeserializeObject(mediaSourceInfoJson, delegate()
            {
                return new MediaSourceInfo();
            }, delegate(MediaSourceInfo info, string key, string value)
            {
                info.DeserializeProperties(key, value);
            });
        }

        /// <summary>
        /// Converts to JSON.
        /// </summary>
        public static string ToJsonArray(MediaSourceInfo[] mediaSourceInfos)
        {
            // ToJson here is the static overload, applied to each element of the array.
            return JsonSerializer.SerializeObjectArray(mediaSourceInfos, ToJson);
        }

        /// <summary>
        /// Converts from JSON.
        /// </summary>
        public static MediaSourceInfo[] FromJsonArray(string mediaSourceInfosJson)
        {
            var list = JsonSerializer.DeserializeObjectArray(mediaSourceInfosJson, FromJson);
            // A null result from the serializer is passed on as null rather than as an empty
            // array.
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

            // Empty strings count as absent and are omitted, so a round trip turns an empty tag
            // into null.
            if (!String.IsNullOrEmpty(Tag))
            {
                jsonObject["tag"] = JsonSerializer.SerializeString(Tag);
            }
            if (!String.IsNullOrEmpty(Label))
            {
                jsonObject["label"] = JsonSerializer.SerializeString(Label);
            }
            // Muted is tri-state: null is omitted, while false is still written.
            if (Muted != null)
            {
                jsonObject["muted"] = JsonSerializer.SerializeBoolean(Muted);
            }
            if (!String.IsNullOrEmpty(InputId))
            {
                jsonObject["inputId"] = JsonSerializer.SerializeString(InputId);
            }
            if (!String.IsNullOrEmpty(InputName))
            {
                jsonObject["inputName"] = JsonSerializer.SerializeString(InputName);
            }
            if (OutputFormat != null)
            {
                jsonObject["outputFormat"] = FormatInfo.ToJson(OutputFormat);
            }
        }

        /// <summary>
        /// Deserializes the property.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // The base sees every key first; keys not matched in the switch below are ignored
            // here.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "tag": Tag = JsonSerializer.DeserializeString(valueJson); break;
                case "label": Label = JsonSerializer.DeserializeString(valueJson); break;
                // The nullable result is stored as is, so a null JSON value leaves Muted null.
                case "muted": Muted = JsonSerializer.DeserializeBoolean(valueJson); break;
                case "inputId": InputId = JsonSerializer.DeserializeString(valueJson); break;
                case "inputName": InputName = JsonSerializer.DeserializeString(valueJson); break;
                // The nested object is parsed by FormatInfo's own FromJson.
                case "outputFormat": OutputFormat = FormatInfo.FromJson(valueJson); break;
            }
        }

        #endregion
    }
}
