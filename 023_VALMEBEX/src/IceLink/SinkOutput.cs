using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A sink output.
    /// </summary>
    [ComVisible(true)]
    public class SinkOutput
    {
        /// <summary>
        /// Gets the unique identifier.
        /// </summary>
        /// <value>The unique identifier.</value>
        public string Id { get; private set; }

        /// <summary>
        /// Gets the name.
        /// </summary>
        /// <value>The name.</value>
        public string Name { get; private set; }

        /// <summary>
        /// Used only by FromJson so that properties can be filled in key by key.
        /// </summary>
        private SinkOutput()
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="SinkOutput" /> class using the specified values.
        /// </summary>
        /// <param name="id">The id.</param>
        /// <param name="name">The name.</param>
        public SinkOutput(string id, string name)
        {
            Id = id;
            Name = name;
        }

        /// <summary>
        /// Returns a <see cref="System.String" /> which represents the sink output.
        /// </summary>
        /// <returns>A <see cref="System.String" /> which represents the sink output.</returns>
        public override string ToString()
        {
            // May return null when the output was built without a name.
            return Name;
        }

        /// <summary>
        /// Serializes this instance to JSON.
        /// </summary>
        /// <returns>A instance of <see cref="String" /> representing this instance in JSON format.</returns>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Serializes the specified instance to JSON.
        /// </summary>
        /// <param name="sinkOutput">The sink output instance.</param>
        /// <returns>A instance of <see cref="String" /> representing the provided instance in JSON format.</returns>
        public static String ToJson(SinkOutput sinkOutput)
        {
            return JsonSerializer.SerializeObject<SinkOutput>(sinkOutput, (SinkOutput obj, Dictionary<string, string> jsonObject) =>
                {
                    // Null properties are left out of the JSON rather than written as null.
                    if (obj.Id != null) { jsonObject["id"] = JsonSerializer.SerializeString(obj.Id); }
                    if (obj.Name != null) { jsonObject["name"] = JsonSerializer.SerializeString(obj.Name); }
                }
            );
        }

        /// <summary>
        /// Deserializes from JSON.
        /// </summary>
        /// <param name="sinkOutputJson">The sink output json.</param>
        /// <returns>An instance of <see cref="SinkOutput"/> representing the provided JSON.</returns>
        public static SinkOutput FromJson(String sinkOutputJson)
        {
            return JsonSerializer.DeserializeObject(sinkOutputJson, () => new SinkOutput(), (SinkOutput obj, string key, string valueJson) =>
                {
                    // Unknown keys are ignored. Missing keys leave the property null.
                    switch (key)
                    {
                        case "id": obj.Id = JsonSerializer.DeserializeString(valueJson); break;
                        case "name": obj.Name = JsonSerializer.DeserializeString(valueJson); break;
                    }
                }
            );
        }

        /// <summary>
        /// Serializes an array of SinkOutput to JSON.
        /// </summary>
        /// <param name="sinkOutputs">The SinkOutput array to be serialized.</param>
        /// <returns>A instance of <see cref="String" /> representing the provided instance array in JSON format.</returns>
        public static String ToJsonArray(SinkOutput[] sinkOutputs)
        {
            return JsonSerializer.SerializeObjectArray<SinkOutput>(sinkOutputs, ToJson);
        }

        /// <summary>
        /// Deserializes an array of sink outputs from JSON.
        /// </summary>
        /// <param name="sinkOutputsJson">The sink outputs json.</param>
        /// <returns>An array of <see cref="SinkOutput" /> instances.</returns>
        public static SinkOutput[] FromJsonArray(String sinkOutputsJson)
        {
            // A null result from the deserializer is passed through as null rather than as an
            // empty array.
            var list = JsonSerializer.DeserializeObjectArray(sinkOutputsJson, FromJson);
            return (list == null) ? null : list.ToArray();
        }
    }
}
