using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the stats associated with a media sink.
    /// </summary>
    [ComVisible(true)]
    public class MediaSinkStats : BaseStats, IEquivalent<MediaSinkStats>
    {
        /// <summary>
        /// Gets the tag.
        /// </summary>
        public string Tag { get; set; }

        /// <summary>
        /// Gets the label.
        /// </summary>
        public string Label { get; set; }

        /// <summary>
        /// Gets whether or not muted.
        /// </summary>
        public bool Muted { get; set; }

        /// <summary>
        /// Gets the output ID.
        /// </summary>
        public string OutputId { get; set; }

        /// <summary>
        /// Gets the output name.
        /// </summary>
        public string OutputName { get; set; }

        /// <summary>
        /// Gets the input format.
        /// </summary>
        public FormatInfo InputFormat { get; set; }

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
        /// <param name="instance">The instance.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJson(MediaSinkStats instance)
        {
            // Fields are written through the SerializeProperties chain, base classes first.
            return JsonSerializer.SerializeObject(instance, (info, dict) => info.SerializeProperties(dict));
        }

        /// <summary>
        /// Creates an instance from a JSON representation.
        /// </summary>
        /// <param name="instanceJson">The instance JSON.</param>
        /// <returns>The instance.</returns>
        public static MediaSinkStats FromJson(string instanceJson)
        {
            return JsonSerializer.DeserializeObject<MediaSinkStats>(instanceJson, () => new MediaSinkStats(), (info, key, value) => info.DeserializeProperties(key, value));
        }

        /// <summary>
        /// Creates a JSON representation from an array.
        /// </summary>
        /// <param name="array">The array.</param>
        /// <returns>The JSON representation.</returns>
        public static string ToJsonArray(MediaSinkStats[] array)
        {
            return JsonSerializer.SerializeObjectArray(array, v => ToJson(v));
        }

        /// <summary>
        /// Creates an array from a JSON representation.
        /// </summary>
        /// <param name="arrayJson">The array JSON.</param>
        /// <returns>The instances.</returns>
        public static MediaSinkStats[] FromJsonArray(string arrayJson)
        {
            var array = JsonSerializer.DeserializeObjectArray<MediaSinkStats>(arrayJson, FromJson);
            // A null parse result stays null rather than becoming an empty array.
            return (array == null) ? null : array.ToArray();
        }

        /// <summary>
        /// Serializes the properties.
        /// </summary>
        /// <param name="jsonObject">The dictionary.</param>
        protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
            base.SerializeProperties(jsonObject);

            // Only null strings are skipped, and empty strings are written, unlike MediaSinkInfo.
            if (Tag != null)
            {
                jsonObject["tag"] = JsonSerializer.SerializeString(Tag);
            }
            if (Label != null)
            {
                jsonObject["label"] = JsonSerializer.SerializeString(Label);
            }

            // Muted is always written, so it round-trips even when false.
            jsonObject["muted"] = JsonSerializer.SerializeBoolean(Muted);

            if (OutputId != null)
            {
                jsonObject["outputId"] = JsonSerializer.SerializeString(OutputId);
            }
            if (OutputName != null)
            {
                jsonObject["outputName"] = JsonSerializer.SerializeString(OutputName);
            }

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
                case "muted":
                    // .Value throws if the value yields no boolean, so a malformed flag aborts the
                    // read.
                    Muted = JsonSerializer.DeserializeBoolean(valueJson).Value;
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

        /// <summary>
        /// Returns a value indicating whether this instance is equivalent to another instance.
        /// </summary>
        /// <param name="instance">The instance.</param>
        /// <returns>The value.</returns>
        public bool IsEquivalent(MediaSinkStats instance)
        {
            // A null instance is never equivalent.
            if (instance == null)
            {
                return false;
            }
            // This ensures instance.InputFormat is non-null whenever the last clause calls
            // IsEquivalent on it. If it is null at that point, InputFormat is null too, and the
            // reference check has already returned true.
            if ((instance.InputFormat == null) && (InputFormat != null))
            {
                return false;
            }
            // Strings compare by value with ==, and null equals only null, so null and "" differ.
            // The format check runs from the other instance's side, the reverse of how the other
            // members are compared.
            return (instance.Tag == Tag) &&
                (instance.Label == Label) &&
                (instance.Muted == Muted) &&
                (instance.OutputId == OutputId) &&
                (instance.OutputName == OutputName) &&
                ((instance.InputFormat == InputFormat) || instance.InputFormat.IsEquivalent(InputFormat));
        }
    }
}
