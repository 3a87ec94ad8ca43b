using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Contains codec stats for a stream.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CodecStats : BaseStats, IEquivalent<CodecStats>
    {
        /// <summary>
        /// The codec type.
        /// </summary>
        public CodecType CodecType { get; internal set; }

        /// <summary>
        /// The RTP payload type.
        /// </summary>
        public int PayloadType { get; internal set; }

        /// <summary>
        /// The name of the codec generally used for encoding and decoding.
        /// </summary>
        public string Name { get; internal set; }

        /// <summary>
        /// The clock rate of the codec.
        /// </summary>
        public int ClockRate { get; internal set; }

        /// <summary>
        /// The number of audio channels. Applies to audio codecs only.
        /// </summary>
        public int ChannelCount { get; internal set; }

        /// <summary>
        /// The codec parameters.
        /// </summary>
        public string Parameters { get; internal set; }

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
        public static string ToJson(CodecStats codec)
        {
            return JsonSerializer.SerializeObject(codec, (obj, jsonObject) =>
            {
                obj.SerializeProperties(jsonObject);
            });
        }

        /// <summary>
        /// Converts the JSON string to an object.
        /// </summary>
        public static CodecStats FromJson(string codecJson)
        {
            return JsonSerializer.DeserializeObject(codecJson, () =>
            {
                return new CodecStats();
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
			// Only Encode writes "encode"; every other CodecType value is written as "decode".
			jsonObject["codecType"] = JsonSerializer.SerializeString(CodecType == CodecType.Encode ? "encode" : "decode");
			// PayloadType and ClockRate are always written, even when zero, because they are plain
			// ints.
			jsonObject["payloadType"] = JsonSerializer.SerializeInteger(PayloadType);
            if (Name != null) { jsonObject["name"] = JsonSerializer.SerializeString(Name); }
			jsonObject["clockRate"] = JsonSerializer.SerializeInteger(ClockRate);
            // A zero ChannelCount is omitted, so it reads back as the default of zero; video
            // codecs usually have none.
            if (ChannelCount != 0) { jsonObject["channelCount"] = JsonSerializer.SerializeInteger(ChannelCount); }
            if (Parameters != null) { jsonObject["parameters"] = JsonSerializer.SerializeString(Parameters); }
        }

        /// <summary>
        /// Deserializes a property to the object.
        /// </summary>
        protected override void DeserializeProperties(string key, string valueJson)
        {
            base.DeserializeProperties(key, valueJson);

	        switch (key)
	        {
				case "codecType":
					string codecTypeStr = JsonSerializer.DeserializeString(valueJson);
					// Any string other than "encode", including a missing or misspelt one, becomes
					// Decode.
					CodecType = codecTypeStr == "encode" ? CodecType.Encode : CodecType.Decode;
					break;
				case "payloadType":
					// Value is taken without a null check, so a JSON null here throws
					// InvalidOperationException.
					PayloadType = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "name":
                    Name = JsonSerializer.DeserializeString(valueJson);
                    break;
				case "clockRate":
					ClockRate = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "channelCount":
					ChannelCount = JsonSerializer.DeserializeInteger(valueJson).Value;
					break;
				case "parameters":
					Parameters = JsonSerializer.DeserializeString(valueJson);
					break;
            }
        }

        /// <summary>
        /// Returns true if the supplied instance has the same property values as this one.
        /// </summary>
        public bool IsEquivalent(CodecStats instance)
        {
            // CodecType is compared too, so an encoder and decoder with identical settings are not
            // equivalent.
            if (instance == null) return false;
            return
                instance.CodecType == CodecType &&
                instance.PayloadType == PayloadType &&
                instance.Name == Name &&
                instance.ClockRate == ClockRate &&
                instance.ChannelCount == ChannelCount &&
                instance.Parameters == Parameters;
        }
    }
}
