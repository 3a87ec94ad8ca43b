using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A source input.
    /// </summary>
    [ComVisible(true)]
    public class SourceInput
    {
        /// <summary>
        /// The ID.
        /// </summary>
        public string Id { get; set; }

        /// <summary>
        /// The name.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// This constructor is used only by FromJson, which fills in the properties afterwards.
        /// </summary>
        private SourceInput()
        {
        }

        /// <summary>
        /// Creates a new source input.
        /// </summary>
        /// <param name="id">The ID.</param>
        /// <param name="name">The name.</param>
        public SourceInput(string id, string name)
        {
            Id = id;
            Name = name;
        }

        /// <summary>
        /// Returns a string that represents the current object.
        /// </summary>
        public override string ToString()
        {
            // The result may be null when the name was never set.
            return Name;
        }

        /// <summary>
        /// Converts the object to a JSON string.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Converts an object to a JSON string.
        /// </summary>
        /// <param name="sourceInput">The object.</param>
        public static string ToJson(SourceInput sourceInput)
        {
            // Null properties are left out of the JSON instead of being written as null.
            return JsonSerializer.SerializeObject<SourceInput>(sourceInput,
                delegate(SourceInput obj, Dictionary<string, string> jsonObject)
                {
                    if (obj.Id != null)
                    {
                        jsonObject["id"] = JsonSerializer.SerializeString(obj.Id);
                    }
                    if (obj.Name != null)
                    {
                        jsonObject["name"] = JsonSerializer.SerializeString(obj.Name);
                    }
                });
        }

        /// <summary>
        /// Converts a deserialized JSON object to an object.
        /// </summary>
        /// <param name="sourceInputJson">The JSON string.</param>
        public static SourceInput FromJson(string sourceInputJson)
        {
            return JsonSerializer.DeserializeObject<SourceInput>(sourceInputJson,
                delegate()
                {
                    return new SourceInput();
                },
                delegate(SourceInput obj, string key, string valueJson)
                {
                    // Unknown keys are silently ignored, so extra fields in the JSON do not cause
                    // a failure.
                    switch (key)
                    {
                        case "id":
                            obj.Id = JsonSerializer.DeserializeString(valueJson);
                            break;
                        case "name":
                            obj.Name = JsonSerializer.DeserializeString(valueJson);
                            break;
                    }
                });
        }

        /// <summary>
        /// Converts an array of objects to a JSON string.
        /// </summary>
        public static string ToJsonArray(SourceInput[] sourceInputs)
        {
            return JsonSerializer.SerializeObjectArray(sourceInputs, ToJson);
        }

        /// <summary>
        /// Converts a deserialized JSON array to an array of objects.
        /// </summary>
        /// <param name="sourceInputsJson">The JSON string.</param>
        public static SourceInput[] FromJsonArray(string sourceInputsJson)
        {
            List<SourceInput> list = JsonSerializer.DeserializeObjectArray(sourceInputsJson, FromJson);
            // A null list from the deserializer is passed through as null, not turned into an
            // empty array.
            if (list != null)
            {
                return list.ToArray();
            }
            return null;
        }
    }
}
