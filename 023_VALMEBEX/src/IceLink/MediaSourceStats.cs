/*
 * Holds the statistics reported for one media source: tag, label, a muted flag, input ID and name,
 * and output format. JSON conversion follows the BaseStats callback pattern, in which
 * JsonSerializer calls SerializeProperties and DeserializeProperties and each one first passes
 * control to the base class. IsEquivalent compares only the fields declared here.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents statistics for a media source.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class MediaSourceStats : BaseStats, IEquivalent<MediaSourceStats>
    {
        /// <summary>
        /// The tag.
        /// </summary>
        public string Tag
        {
            get;
            set;
        }

        /// <summary>
        /// The label.
        /// </summary>
        public string Label
        {
            get;
            set;
        }

        /// <summary>
        /// Whether or not the media is muted.
        /// </summary>
        public bool Muted
        {
            get;
            set;
        }

        /// <summary>
        /// The input ID.
        /// </summary>
        public string InputId
        {
            get;
            set;
        }

        /// <summary>
        /// The input name.
        /// </summary>
        public string InputName
        {
            get;
            set;
        }

        /// <summary>
        /// The output format.
        /// </summary>
        public FormatInfo OutputFormat
        {
            get;
            set;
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
        public static string ToJson(MediaSourceStats instance)
        {
            // JsonSerializer supplies the dictionary and calls back into SerializeProperties, so
            // base-class fields and the fields here share one JSON object.
            return JsonSerializer.SerializeObject(instance, delegate(MediaSourceStats info, Dictionary<string, string> dict)
            {
                info.SerializeProperties(dict);
            });
        }

        /// <summary>
        /// Deserializes from JSON.
        /// </summary>
        public static MediaSourceStats FromJson(string instanceJson)
        {
            // The factory callback creates an empty instance. Each key and value pair is then
            // passed to DeserializeProperties, so keys that are absent leave their properties at
            // default values.
            return JsonSerializer.DeserializeObject(instanceJson, delegate()
            {
                return new MediaSourceStats();
            }, delegate(MediaSourceStats info, string key, string value)
            {
                info.DeserializeProperties(key, value);
            });
        }

        /// <summary>
        /// Serialize properties to the specified target.
        /// </summary>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            if (Tag != null)
            {
                jsonObject["tag"] = JsonSerializer.SerializeString(Tag);
            }
            if (Label != null)
            {
                jsonObject["label"] = JsonSerializer.SerializeString(Label);
            }
            // Unlike the other fields, muted is always written, even when false, so its JSON key
            // is present whenever this class writes its fields.
            jsonObject["muted"] = JsonSerializer.SerializeBoolean(Muted);
            if (InputId != null)
            {
                jsonObject["inputId"] = JsonSerializer.SerializeString(InputId);
            }
            if (InputName != null)
            {
                jsonObject["inputName"] = JsonSerializer.SerializeString(InputName);
            }
            if (OutputFormat != null)
            {
                jsonObject["outputFormat"] = FormatInfo.ToJson(OutputFormat);
            }
        }

        /// <summary>
        /// Deserialize properties from the specified JSON.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

            // Keys this class does not know, including those handled by the base class, fall
            // through to the empty default case.
            if (key != null)
            {
                switch (key)
                {
                    case "tag":
                        Tag = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "label":
                        Label = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "muted":
                        Muted = JsonSerializer.DeserializeBoolean(valueJson).Value;
                        break;
                    case "inputId":
                        InputId = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "inputName":
                        InputName = JsonSerializer.DeserializeString(valueJson);
                        break;
                    case "outputFormat":
                        OutputFormat = FormatInfo.FromJson(valueJson);
                        break;
                    default:
                        break;
                }
            }
        }

        /// <summary>
        /// Whether or not the stats are equivalent to the provided stats.
        /// </summary>
        /// <returns>True or false.</returns>
        public bool IsEquivalent(MediaSourceStats instance)
        {
            if (instance == null)
            {
                return false;
            }
            // When the other stats have no output format but these do, the result is false. When
            // both have none, the check at the end of the return expression passes.
            if (instance.OutputFormat == null && OutputFormat != null)
            {
                return false;
            }
            // Strings are compared by value. When the other stats have an output format, the
            // comparison is handed to that format's IsEquivalent, which receives this instance's
            // OutputFormat even if it is null.
            return
                instance.Tag == Tag
                && instance.Label == Label
                && instance.Muted == Muted
                && instance.InputId == InputId
                && instance.InputName == InputName
                && (instance.OutputFormat == null || instance.OutputFormat.IsEquivalent(OutputFormat));
        }
    }
}
