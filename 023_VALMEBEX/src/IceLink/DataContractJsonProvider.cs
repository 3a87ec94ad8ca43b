using System.IO;
using System.Runtime.InteropServices;
using System.Runtime.Serialization.Json;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a data-contract-driven JSON provider.
    /// </summary>
    [ComVisible(true)]
    public class DataContractJsonProvider : JsonProvider
    {
        /// <summary>
        /// Serializes the specified value to JSON.
        /// </summary>
        /// <typeparam name="T">The value type.</typeparam>
        /// <param name="value">The value.</param>
        /// <returns>The JSON.</returns>
        public override string Serialize<T>(T value)
        {
            // A null value is written as the JSON literal null, with no serializer built for it.
            if (value == null)
            {
                return "null";
            }
            else
            {
                using (MemoryStream stream = new MemoryStream())
                {
                    // Uses the runtime type, not T, so members declared only on a derived type are
                    // still written.
                    DataContractJsonSerializer json = new DataContractJsonSerializer(value.GetType());
                    json.WriteObject(stream, value);
                    byte[] data = stream.ToArray();
                    // The serializer writes UTF-8, so the bytes are decoded back into a string the
                    // same way.
                    return Utf8.Decode(data, 0, data.Length);
                }
            }
        }

        /// <summary>
        /// Deserializes the specified JSON to a value.
        /// </summary>
        /// <typeparam name="T">The value type.</typeparam>
        /// <param name="valueJson">The serialized value.</param>
        /// <returns>The value.</returns>
        public override T Deserialize<T>(string valueJson)
        {            
            // Throws if the JSON does not match the data contract of T; no null check is made on
            // the input string.
            using (MemoryStream stream = new MemoryStream(Utf8.Encode(valueJson)))
            {
                DataContractJsonSerializer ser = new DataContractJsonSerializer(typeof(T));
                return (T)ser.ReadObject(stream);
            }
        }
    }
}
