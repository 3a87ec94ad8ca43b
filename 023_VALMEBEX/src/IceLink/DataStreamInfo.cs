using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Specifies the data stream usage description.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class DataStreamInfo : StreamInfo
	{
		/// <summary>
		/// An array of data channel usage descriptions.
		/// </summary>
		public DataChannelInfo[] Channels { get; set; }

		/// <summary>
		/// Converts the object to a JSON string.
		/// </summary>
		public string ToJson()
		{
			return ToJson(this);
		}

		/// <summary>
		/// Serializes the properties to the specified JSON dictionary.
		/// </summary>
		protected override void SerializeProperties(Dictionary<string, string> jsonObject)
		{
			base.SerializeProperties(jsonObject);
			// Channels are nested as a JSON array built by DataChannelInfo; a null array is
			// omitted and reads back null.
			if (Channels != null) { jsonObject["channels"] = DataChannelInfo.ToJsonArray(Channels); }
		}

		/// <summary>
		/// Deserializes a property to the object.
		/// </summary>
		protected override void DeserializeProperties(string key, string valueJson)
		{
			// Stream-level keys are handled by StreamInfo first; only "channels" is read here.
			base.DeserializeProperties(key, valueJson);
			switch (key)
			{
				case "channels":
					// A "channels" value that is not an array gives null rather than an empty
					// array.
					Channels = DataChannelInfo.FromJsonArray(valueJson);
					break;
			}
		}

		/// <summary>
		/// Converts the object to a JSON string.
		/// </summary>
		public static string ToJson(DataStreamInfo dataStreamInfo)
		{
			return JsonSerializer.SerializeObject(dataStreamInfo, (info, dict) =>
			{
				info.SerializeProperties(dict);
			});
		}

		/// <summary>
		/// Converts the JSON string to an object.
		/// </summary>
		public static DataStreamInfo FromJson(string dataStreamInfoJson)
		{
			return JsonSerializer.DeserializeObject(dataStreamInfoJson, () =>
			{
				return new DataStreamInfo();
			}, (info, key, value) =>
			{
				info.DeserializeProperties(key, value);
			});
		}

		/// <summary>
		/// Converts the object array to a JSON string.
		/// </summary>
		public static string ToJsonArray(DataStreamInfo[] dataStreamInfos)
		{
			return JsonSerializer.SerializeObjectArray(dataStreamInfos, (dataStreamInfo) =>
			{
				return DataStreamInfo.ToJson(dataStreamInfo);
			});
		}
		/// <summary>
		/// Converts the JSON string to an object array.
		/// </summary>
		public static DataStreamInfo[] FromJsonArray(string dataStreamInfosJson)
		{
			var list = JsonSerializer.DeserializeObjectArray(dataStreamInfosJson, (dataStreamInfoJson) =>
			{
				return DataStreamInfo.FromJson(dataStreamInfoJson);
			});

			// A null result from the array reader is passed through unchanged as null.
			if (list == null)
				return null;

			return list.ToArray();
		}
	}
}
