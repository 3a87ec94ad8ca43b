using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Specifies the data channel usage description.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class DataChannelInfo : Info
	{
		/// <summary>
		/// The label of the data channel used to differentiate it from other data channels.
		/// </summary>
		public string Label { get; set; }

		/// <summary>
		/// Whether or not the data channel is ordered.
		/// </summary>
		public bool Ordered { get; set; }

		/// <summary>
		/// The sub protocol name used to negotiate a data protocol.
		/// </summary>
		public string Subprotocol { get; set; }

		/// <summary>
		/// Serializes the properties to the specified JSON dictionary.
		/// </summary>
		protected override void SerializeProperties(Dictionary<string, string> jsonObject)
		{
			base.SerializeProperties(jsonObject);
			if (Label != null) { jsonObject["label"] = JsonSerializer.SerializeString(Label); }
			// Only true is written; false is omitted and reads back as the default false.
			if (Ordered) { jsonObject["ordered"] = JsonSerializer.SerializeBoolean(Ordered); }
			// Subprotocol uses the key "subprotocol", which differs from the "protocol" key used
			// by DataChannelStats.
			if (Subprotocol != null) { jsonObject["subprotocol"] = JsonSerializer.SerializeString(Subprotocol); }
		}

		/// <summary>
		/// Deserializes a property to the object.
		/// </summary>
		protected override void DeserializeProperties(string key, string valueJson)
		{
			base.DeserializeProperties(key, valueJson);
			// Unrecognised keys are ignored after the base class has seen them.
			switch (key)
			{
				case "label":
					Label = JsonSerializer.DeserializeString(valueJson);
					break;
				case "ordered":
					// Value is read without a null check, so a JSON null for "ordered" throws
					// InvalidOperationException.
					Ordered = JsonSerializer.DeserializeBoolean(valueJson).Value;
					break;
				case "subprotocol":
					Subprotocol = JsonSerializer.DeserializeString(valueJson);
					break;
			}
		}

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
		public static string ToJson(DataChannelInfo dataChannelInfo)
		{
			return JsonSerializer.SerializeObject(dataChannelInfo, (info, dict) =>
			{
				info.SerializeProperties(dict);
			});
		}

		/// <summary>
		/// Converts the JSON string to an object.
		/// </summary>
		public static DataChannelInfo FromJson(string dataChannelInfoJson)
		{
			return JsonSerializer.DeserializeObject(dataChannelInfoJson, () =>
			{
				return new DataChannelInfo();
			}, (info, key, value) =>
			{
				info.DeserializeProperties(key, value);
			});
		}

		/// <summary>
		/// Converts the object array to a JSON string.
		/// </summary>
		public static string ToJsonArray(DataChannelInfo[] dataChannelInfos)
		{
			return JsonSerializer.SerializeObjectArray(dataChannelInfos, (dataChannelInfo) =>
			{
				return DataChannelInfo.ToJson(dataChannelInfo);
			});
		}

		/// <summary>
		/// Converts the JSON string to an object array.
		/// </summary>
		public static DataChannelInfo[] FromJsonArray(string dataChannelInfosJson)
		{
			var list = JsonSerializer.DeserializeObjectArray(dataChannelInfosJson, (dataChannelInfoJson) =>
			{
				return DataChannelInfo.FromJson(dataChannelInfoJson);
			});

			// A null list is returned as null so callers can tell a missing array from an empty
			// one.
			if (list == null)
				return null;

			return list.ToArray();
		}
	}
}
