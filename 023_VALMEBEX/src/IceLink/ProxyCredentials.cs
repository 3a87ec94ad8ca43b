using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Proxy credentials.
	/// </summary>
	[ComVisible(true)]
	public class ProxyCredentials
	{
		#region Strong Properties

		/// <summary>
		/// The username.
		/// </summary>
		public string Username { get; set; }

		/// <summary>
		/// The password.
		/// </summary>
		public string Password { get; set; }

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="ProxyCredentials" /> class.
		/// </summary>
		private ProxyCredentials()
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="ProxyCredentials" /> class.
		/// </summary>
		public ProxyCredentials(string username, string password)
		{
			// Either value may be null; ToJson then omits that field and FromJson leaves it null.
			Username = username;
			Password = password;
		}

		#endregion

		#region Serialization

		/// <summary>
		/// Serializes this instance to JSON.
		/// </summary>
		public string ToJson()
		{
			return ToJson(this);
		}

		/// <summary>
		/// Serializes an instance to JSON.
		/// </summary>
		public static string ToJson(ProxyCredentials instance)
		{
			return JsonSerializer.SerializeObject<ProxyCredentials>(instance, (obj, jsonObj) =>
			{
				// Only non-null fields are written, so JSON from credentials with both fields null
				// is an empty object.
				if (obj.Username != null)
				{
					jsonObj["username"] = JsonSerializer.SerializeString(obj.Username);
				}
				if (obj.Password != null)
				{
					jsonObj["password"] = JsonSerializer.SerializeString(obj.Password);
				}
			});
		}

		/// <summary>
		/// Deserializes an instance from JSON.
		/// </summary>
		public static ProxyCredentials FromJson(string instanceJson)
		{
			// The private constructor lets deserialization build an instance before the fields are
			// read; unknown keys are skipped.
			return JsonSerializer.DeserializeObject<ProxyCredentials>(instanceJson, () => new ProxyCredentials(), (obj, key, valueJson) =>
			{
				switch (key)
				{
					case "username":
						obj.Username = JsonSerializer.DeserializeString(valueJson);
						break;
					case "password":
						obj.Password = JsonSerializer.DeserializeString(valueJson);
						break;
				}
			});
		}

		#endregion
	}
}
