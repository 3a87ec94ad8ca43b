using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Contains data channel stats for a stream.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class DataChannelStats : BaseStats
	{
		/// <summary>
		/// The data channel label.
		/// </summary>
		public string Label { get; internal set; }

		/// <summary>
		/// Whether or not the data channel is ordered.
		/// </summary>
		public bool Ordered { get; internal set; }

		/// <summary>
		/// The data channel protocol.
		/// </summary>
		public string Protocol { get; internal set; }

		/// <summary>
		/// Creates a new <c>DataChannelStats</c>.
		/// </summary>
		public DataChannelStats() {
			// Set explicitly so a fresh object and one read from JSON without a "state" key both
			// start at New.
			this.State = DataChannelState.New;
		}

		/// <summary>
		/// The data channel state.
		/// </summary>
		public DataChannelState State { get; internal set; }

		/// <summary>
		/// The number of messages sent on the data channel.
		/// </summary>
		public long MessagesSent { get; internal set; }

		/// <summary>
		/// The number of bytes sent on the data channel.
		/// </summary>
		public long BytesSent { get; internal set; }

		/// <summary>
		/// The number of messages received on the data channel.
		/// </summary>
		public long MessagesReceived { get; internal set; }

		/// <summary>
		/// The number of bytes received on the data channel.
		/// </summary>
		public long BytesReceived { get; internal set; }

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
		public static string ToJson(DataChannelStats dataChannel)
		{
			return JsonSerializer.SerializeObject(dataChannel, (obj, jsonObject) =>
			{
				obj.SerializeProperties(jsonObject);
			});
		}

		/// <summary>
		/// Converts the JSON string to an object.
		/// </summary>
		public static DataChannelStats FromJson(string dataChannelJson)
		{
			return JsonSerializer.DeserializeObject(dataChannelJson, () =>
			{
				return new DataChannelStats();
			}, (obj, key, valueJson) =>
			{
				obj.DeserializeProperties(key, valueJson);
			});
		}

		/// <summary>
		/// Converts the object array to a JSON string.
		/// </summary>
		public static string ToJsonArray(DataChannelStats[] dataChannels)
		{
			return JsonSerializer.SerializeObjectArray(dataChannels, (obj) =>
			{
				return DataChannelStats.ToJson(obj);
			});
		}
		/// <summary>
		/// Converts the JSON string to an object array.
		/// </summary>
		public static DataChannelStats[] FromJsonArray(string dataChannelsJson)
		{
			var list = JsonSerializer.DeserializeObjectArray(dataChannelsJson, (objJson) =>
			{
				return DataChannelStats.FromJson(objJson);
			});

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
			if (Label != null) { jsonObject["label"] = JsonSerializer.SerializeString(Label); }
			// Ordered and the four counters are always written, even when false or zero.
			jsonObject["ordered"] = JsonSerializer.SerializeBoolean(Ordered);
			if (Protocol != null) { jsonObject["protocol"] = JsonSerializer.SerializeString(Protocol); }
			// A state outside the listed values is written as null and reads back as New.
			jsonObject["state"] = JsonSerializer.SerializeString(StateToString(State));
			jsonObject["messagesSent"] = JsonSerializer.SerializeLong(MessagesSent);
			jsonObject["bytesSent"] = JsonSerializer.SerializeLong(BytesSent);
			jsonObject["messagesReceived"] = JsonSerializer.SerializeLong(MessagesReceived);
			jsonObject["bytesReceived"] = JsonSerializer.SerializeLong(BytesReceived);
		}

		/// <summary>
		/// Deserializes a property to the object.
		/// </summary>
		protected override void DeserializeProperties(string key, string valueJson)
		{
			base.DeserializeProperties(key, valueJson);
			switch (key)
			{
				case "label":
					Label = JsonSerializer.DeserializeString(valueJson);
					break;
				case "ordered":
					// Ordered and the counters are read with Value and no null check, so a JSON
					// null for any of them throws InvalidOperationException.
					Ordered = JsonSerializer.DeserializeBoolean(valueJson).Value;
					break;
				case "protocol":
					Protocol = JsonSerializer.DeserializeString(valueJson);
					break;
				case "state":
					// A missing or unknown state string maps to New through StateFromString.
					State = StateFromString(JsonSerializer.DeserializeString(valueJson));
					break;
				case "messagesSent":
					// Counters are long, so values above the int range survive the round trip.
					MessagesSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "bytesSent":
					BytesSent = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "messagesReceived":
					MessagesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
				case "bytesReceived":
					BytesReceived = JsonSerializer.DeserializeLong(valueJson).Value;
					break;
			}
		}

		private string StateToString(DataChannelState state)
		{
			switch (state)
			{
				case DataChannelState.New:
					return "new";
				case DataChannelState.Connecting:
					return "connecting";
				case DataChannelState.Connected:
					return "connected";
				case DataChannelState.Failed:
					return "failed";
				case DataChannelState.Closing:
					return "closing";
				case DataChannelState.Closed:
					return "closed";
				default:
					return null;
			}
		}

		private DataChannelState StateFromString(string stateString)
		{
			if (stateString != null)
			{
				switch (stateString)
				{
					case "new":
						return DataChannelState.New;
					case "connecting":
						return DataChannelState.Connecting;
					case "connected":
						return DataChannelState.Connected;
					case "failed":
						return DataChannelState.Failed;
					case "closing":
						return DataChannelState.Closing;
					case "closed":
						return DataChannelState.Closed;
				}
			}

			// New is returned for null and for any unlisted string, mirroring the constructor
			// default.
			return DataChannelState.New;
		}
	}
}
