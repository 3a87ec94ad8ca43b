using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
	public partial class AudioBuffer
	{
		/// <summary>
		/// Converts the object to a JSON string.
		/// </summary>
		public string ToJson()
		{
			return AudioBuffer.ToJson(this);
		}

		/// <summary>
		/// Converts the object to a JSON string.
		/// </summary>
		public static string ToJson(AudioBuffer audioBuffer)
		{
			return JsonSerializer.SerializeObject<AudioBuffer>(audioBuffer, (AudioBuffer obj, Dictionary<string, string> jsonObject) =>
			{
				// Values are read from the outer audioBuffer, not the lambda argument; both refer
				// to the same object here.
				jsonObject["gain"] = JsonSerializer.SerializeDouble(audioBuffer.Gain);
				jsonObject["isMuted"] = JsonSerializer.SerializeBoolean(audioBuffer.IsMuted);
				jsonObject["dataBuffers"] = DataBuffer.ToJsonArray(audioBuffer.DataBuffers);
				jsonObject["format"] = AudioFormat.ToJson(audioBuffer.Format);
			});
		}

		/// <summary>
		/// Converts the string to an instance of this class.
		/// </summary>
		public static AudioBuffer FromJson(string audioBufferJson)
		{
			// Uses the protected constructor, so InitBuffer does not run and byte order is not
			// reconciled with the format.
			return JsonSerializer.DeserializeObject<AudioBuffer>(audioBufferJson, () => { return new AudioBuffer(); }, (AudioBuffer audioBuffer, string name, string valueJson) =>
			{
				switch (name)
				{
					case "gain":
						// Throws if the gain value is JSON null.
						audioBuffer.Gain = JsonSerializer.DeserializeDouble(valueJson).Value;
						break;
					case "isMuted":
						audioBuffer.SetIsMuted((bool)(JsonSerializer.DeserializeBoolean(valueJson)));
						break;
					case "dataBuffers":
						audioBuffer.DataBuffers = DataBuffer.FromJsonArray(valueJson);
						break;
					case "format":
						audioBuffer.Format = AudioFormat.FromJson(valueJson);
						break;
				}
			});
		}

		/// <summary>
		/// Converts the object to a JSON string.
		/// </summary>
		public static string ToJsonArray(AudioBuffer[] audioBuffers)
		{
			return JsonSerializer.SerializeObjectArray<AudioBuffer>(audioBuffers, ToJson);
		}

		/// <summary>
		/// Converts the string to an instance of this class.
		/// </summary>
		public static AudioBuffer[] FromJsonArray(string audioBuffersJson)
		{
			var audioBuffers = JsonSerializer.DeserializeObjectArray<AudioBuffer>(audioBuffersJson, FromJson);
			// A null array in gives null out rather than an empty array.
			if (audioBuffers == null)
			{
				return null;
			}
			return audioBuffers.ToArray();
		}
	}
}
