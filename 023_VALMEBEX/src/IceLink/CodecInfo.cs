using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Specifies the codec usage description.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class CodecInfo : Info
    {
        /// <summary>
        /// The codec name. If this value is not specified, a default value will be used.
        /// </summary>
        public string Name { get; set; }

        /// <summary>
        /// The codec clock rate. If this value is not specified, a default value will be used.
        /// </summary>
        public int? ClockRate { get; set; }

        /// <summary>
        /// The codec channel count. If this value is not specified, a default value will be used.
        /// </summary>
        public int? ChannelCount { get; set; }

        /// <summary>
        /// The codec parameters. If this value is not specified, a default value will be used.
        /// </summary>
        public string Parameters { get; set; }

        /// <summary>
        /// The codec payload type. When an encoder codec info is specified for local, this value must be specified.
        /// When an encoder codec info is specified for remote, this value is ignored. When a decoder codec info is
        /// specified for local, this value is ignored. When a decoder codec info is specified for remote, this
        /// value must be specified.
        /// </summary>
        public int? PayloadType { get; set; }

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
        public static string ToJson(CodecInfo codecInfo)
        {
			return JsonSerializer.SerializeObject(codecInfo, (info, dict) => 
            {
                info.SerializeProperties(dict);
			});
        }

        /// <summary>
        /// Converts the JSON string to an object.
        /// </summary>
        public static CodecInfo FromJson(string codecInfoJson)
        {
			return JsonSerializer.DeserializeObject(codecInfoJson, () => 
            {
				return new CodecInfo();
			}, (info, key, value) => 
            {
				info.DeserializeProperties(key, value);
			});
        }

        /// <summary>
        /// Converts the object array to a JSON string.
        /// </summary>
        public static string ToJsonArray(CodecInfo[] codecInfos)
        {
			return JsonSerializer.SerializeObjectArray(codecInfos, (codecInfo) =>
            {
				return CodecInfo.ToJson(codecInfo);
			});
        }

        /// <summary>
        /// Converts the JSON string to an object array.
        /// </summary>
        public static CodecInfo[] FromJsonArray(string codecInfosJson)
        {
			var list = JsonSerializer.DeserializeObjectArray(codecInfosJson, (codecInfoJson) =>
            {
				return CodecInfo.FromJson(codecInfoJson);
			});

			// A null list means the input held no array; callers see null, not an empty array.
			if (list == null)
				return null;

			return list.ToArray();
        }

        /// <summary>
        /// Serializes the properties to the specified JSON dictionary.
        /// </summary>
		protected override void SerializeProperties(Dictionary<string, string> jsonObject)
        {
			base.SerializeProperties(jsonObject);
			// Empty strings are dropped as well as nulls, so an empty Name reads back as null and
			// the default is used.
			if (!String.IsNullOrEmpty(Name)) { jsonObject["name"] = JsonSerializer.SerializeString(Name); }
			// Only set nullable values are written; an unset ClockRate stays absent so the
			// receiver keeps its default.
			if (ClockRate != null) { jsonObject["clockRate"] = JsonSerializer.SerializeInteger(ClockRate); }
			if (ChannelCount != null) { jsonObject["channelCount"] = JsonSerializer.SerializeInteger(ChannelCount); }
			// Like Name, an empty Parameters string is omitted, so empty and unset cannot be told
			// apart after a round trip.
			if (!String.IsNullOrEmpty(Parameters)) { jsonObject["parameters"] = JsonSerializer.SerializeString(Parameters); }
			// PayloadType is written whenever set, whether local or remote; the rules in its
			// summary are applied elsewhere.
			if (PayloadType != null) { jsonObject["payloadType"] = JsonSerializer.SerializeInteger(PayloadType); }
        }

        /// <summary>
        /// Deserializes a property to the object.
        /// </summary>
		protected override void DeserializeProperties(string key, string valueJson)
        {
			base.DeserializeProperties(key, valueJson);
			// Unknown keys fall through the switch and are ignored.
			switch (key)
			{
				case "name":
					Name = JsonSerializer.DeserializeString(valueJson);
					break;
				case "clockRate":
					ClockRate = JsonSerializer.DeserializeInteger(valueJson);
					break;
				case "channelCount":
					ChannelCount = JsonSerializer.DeserializeInteger(valueJson);
					break;
				case "parameters":
					Parameters = JsonSerializer.DeserializeString(valueJson);
					break;
				case "payloadType":
					PayloadType = JsonSerializer.DeserializeInteger(valueJson);
					break;
            }
        }
    }
}
