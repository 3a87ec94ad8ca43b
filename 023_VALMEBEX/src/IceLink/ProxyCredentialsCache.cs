using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A cache containing proxy credentials.
	/// </summary>
	[ComVisible(true)]
	public class ProxyCredentialsCache
	{
		#region Strong Properties

		/// <summary>
		/// The cache.
		/// </summary>
		public ManagedConcurrentDictionary<string, ProxyCredentials> Cache { get; private set; }

		/// <summary>
		/// The default credentials.
		/// </summary>
		public ProxyCredentials DefaultCredentials { get; set; }

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="ProxyCredentialsCache" /> class.
		/// </summary>
		public ProxyCredentialsCache()
		{
			// The cache starts empty, so every lookup falls back to DefaultCredentials until
			// addresses are added.
			Cache = new ManagedConcurrentDictionary<string, ProxyCredentials>();
		}

		#endregion

		#region Methods

		/// <summary>
		/// Gets proxy credentials.
		/// </summary>
		public ProxyCredentials GetCredentials(string proxyIPAddress)
		{
			ProxyCredentials proxyCredentials = null;
			Cache.TryGetValue(proxyIPAddress, out proxyCredentials);

			// A missing key and a key stored with null credentials both fall back to
			// DefaultCredentials, which may itself be null.
			return proxyCredentials ?? DefaultCredentials;
		}

		/// <summary>
		/// Sets proxy credentials.
		/// </summary>
		public void SetCredentials(string proxyIPAddress, ProxyCredentials proxyCredentials)
		{
			// A null address sets the default instead of a cache entry, so SetCredentials(null, x)
			// replaces the fallback for every unknown proxy.
			if (proxyIPAddress == null)
			{
				DefaultCredentials = proxyCredentials;
				return;
			}

			SetCredentials(new string[] { proxyIPAddress }, proxyCredentials);
		}

		/// <summary>
		/// Sets proxy credentials.
		/// </summary>
		public void SetCredentials(string[] proxyIPAddresses, ProxyCredentials proxyCredentials)
		{
			// A null array also targets the default; an empty array changes nothing.
			if (proxyIPAddresses == null)
			{
				DefaultCredentials = proxyCredentials;
				return;
			}

			foreach (var proxyIPAddress in proxyIPAddresses)
			{
				// Duplicate addresses simply overwrite, so the last credentials given for an
				// address win.
				Cache.AddOrUpdate(proxyIPAddress, proxyCredentials);
			}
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
		public static string ToJson(ProxyCredentialsCache instance)
		{
			return JsonSerializer.SerializeObject<ProxyCredentialsCache>(instance, (obj, jsonObj) =>
			{
				// The default is left out of the JSON when null, so a round trip restores it as
				// null rather than as an empty object.
				if (obj.DefaultCredentials != null)
				{
					jsonObj["defaultCredentials"] = ProxyCredentials.ToJson(obj.DefaultCredentials);
				}
				jsonObj["cache"] = SerializeCache(obj.Cache);
			});
		}

		/// <summary>
		/// Deserializes an instance from JSON.
		/// </summary>
		public static ProxyCredentialsCache FromJson(string instanceJson)
		{
			// Keys other than "defaultCredentials" and "cache" are ignored, and a missing "cache"
			// leaves the empty dictionary from the constructor.
			return JsonSerializer.DeserializeObject<ProxyCredentialsCache>(instanceJson, () => new ProxyCredentialsCache(), (obj, key, valueJson) =>
			{
				switch (key)
				{
					case "defaultCredentials":
						obj.DefaultCredentials = ProxyCredentials.FromJson(valueJson);
						break;
					case "cache":
						obj.Cache = DeserializeCache(valueJson);
						break;
				}
			});
		}

		/// <summary>
		/// Serializes the cache.
		/// </summary>
		private static string SerializeCache(ManagedConcurrentDictionary<string, ProxyCredentials> cache)
		{
			var map = new Dictionary<string, ProxyCredentials>();

			// Each key is looked up again and skipped if it has gone in the meantime, so a
			// concurrent removal cannot break the snapshot.
			foreach (var key in cache.Keys)
			{
				ProxyCredentials proxyCredentials = null;
				if (cache.TryGetValue(key, out proxyCredentials))
				{
					map[key] = proxyCredentials;
				}
			}

			return JsonSerializer.SerializeDictionary<ProxyCredentials>(map, (valueObj) => ProxyCredentials.ToJson(valueObj));
		}

		/// <summary>
		/// Deserializes the cache.
		/// </summary>
		private static ManagedConcurrentDictionary<string, ProxyCredentials> DeserializeCache(string cacheJson)
		{
			var cache = new ManagedConcurrentDictionary<string, ProxyCredentials>();

			var map = JsonSerializer.DeserializeDictionary<ProxyCredentials>(cacheJson, () => new Dictionary<string, ProxyCredentials>(), (valueJson) => ProxyCredentials.FromJson(valueJson));

			foreach (var key in map.Keys)
			{
				// TryAdd keeps the first value if the map held the same key twice.
				cache.TryAdd(key, map[key]);
			}

			return cache;
		}

		#endregion
	}
}
