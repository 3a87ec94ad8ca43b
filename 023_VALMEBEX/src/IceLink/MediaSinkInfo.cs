using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a media sink.
    /// </summary>
    [ComVisible(true)]
    public class MediaSinkInfo : Info
    {
        /// <summary>
        /// Gets or sets the tag.
        /// </summary>
        public string Tag
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the label.
        /// </summary>
        public string Label
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the output ID.
        /// </summary>
        public string OutputId
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the output name.
        /// </summary>
        public string OutputName
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the input format.
        /// </summary>
        public FormatInfo InputFormat
        {
            get;
            set;
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="MediaSinkInfo"/> class.
        /// </summary>
        public MediaSinkInfo()
        {
        }

        /// <summary>
        /// Builds a snapshot from the current and previous sink stats. With no previous stats every
        /// field is copied. Otherwise each string is passed through ProcessString together with its
        /// previous value. Muted is not carried into the snapshot.
        /// </summary>
        internal MediaSinkInfo(MediaSinkStats stats, MediaSinkStats lastStats)
        {
            // Id is always copied, so the snapshot names its sink even when nothing else is set.
            Id = stats.Id;

            // isFirst is true only when there are no previous stats.
            var isFirst = (lastStats == null);

            Tag = isFirst ? stats.Tag : ProcessString(stats.Tag, lastStats.Tag);
            Label = isFirst ? stats.Label : ProcessString(stats.Label, lastStats.Label);
            OutputId = isFirst ? stats.OutputId : ProcessString(stats.OutputId, lastStats.OutputId);
            OutputName = isFirst ? stats.OutputName : ProcessString(stats.OutputName, lastStats.OutputName);

            if (stats.InputFormat != null)
            {
                // The format is set only on the first snapshot or when it is no longer equivalent
                // to the previous one. Otherwise it stays null and is left out of the JSON.
                if (isFirst || (!stats.InputFormat.IsEquivalent(lastStats.InputFormat)))
                {
                    // A new FormatInfo is built from name, clock rate and channel count, so the
                    // snapshot does not hold the same object as the stats.
                    InputFormat = new FormatInfo(stats.InputFormat.Name, stats.InputFormat.ClockRate, stats.InputFormat.ChannelCount);
                }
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
        /// <param name="mediaSinkInfo">The media sink.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaSinkInfo mediaSinkInfo)
        {
            return JsonSerializer.SerializeObject(mediaSinkInfo, (info, dict) => info.SerializeProperties(dict));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="mediaSinkInfoJson">The media sink info JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaSinkInfo FromJson(string mediaSinkInfoJson)
        {
            return JsonSerializer.DeserializeObject<MediaSinkInfo>(mediaSinkInfoJson, () => new MediaSinkInfo(), (info, key, value) => info.DeserializeProperties(key, value));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="mediaSinkInfos">The media sinks.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaSinkInfo[] mediaSinkInfos)
        {
            return JsonSerializer.SerializeObjectArray(mediaSinkInfos, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="mediaSinkInfosJson">The media sinks JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaSinkInfo[] FromJsonArray(string mediaSinkInfosJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaSinkInfo>(mediaSinkInfosJson, FromJson);
            return (array == null) ? null : array.ToArray();
        }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Empty strings are skipped as well as null, unlike MediaSinkStats, so an empty Tag is
            // not written and reads back as null.
            if (!String.IsNullOrEmpty(Tag))
            {
                jsonObject["tag"] = JsonSerializer.SerializeString(Tag);
            }
            if (!String.IsNullOrEmpty(Label))
            {
                jsonObject["label"] = JsonSerializer.SerializeString(Label);
            }
            if (!String.IsNullOrEmpty(OutputId))
            {
                jsonObject["outputId"] = JsonSerializer.SerializeString(OutputId);
            }
            if (!String.IsNullOrEmpty(OutputName))
            {
                jsonObject["outputName"] = JsonSerializer.SerializeString(OutputName);
            }

            // The "inputFormat" key is absent both when the format is unchanged since the last
            // snapshot and when the stats had none.
            if (InputFormat != null)
            {
                jsonObject["inputFormat"] = FormatInfo.ToJson(InputFormat);
            }
        }

        /// <summary>
        /// Deserializes the properties.
        /// </summary>
        /// <param name="key">The key.</param>
        /// <param name="valueJson">The value JSON.</param>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            // Base keys are handled first, and unknown keys are ignored.
            base.DeserializeProperties(key, valueJson);

            switch (key)
            {
                case "tag":
                    Tag = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "label":
                    Label = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "outputId":
                    OutputId = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "outputName":
                    OutputName = JsonSerializer.DeserializeString(valueJson);
                    break;
                case "inputFormat":
                    InputFormat = FormatInfo.FromJson(valueJson);
                    break;
            }
        }
    }
}
