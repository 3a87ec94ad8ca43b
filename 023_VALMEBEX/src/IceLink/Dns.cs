namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents DNS methods.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public static class Dns
	{
		private static ILog _log = Log.GetLogger(typeof(Dns));
		/// <summary>
		/// Resolves a hostname asynchronously.
		/// </summary>
		/// <param name="name">The hostname.</param>
		/// <param name="callback">The callback should accept two parameters. The first is an array of IP addresses and the second is the state passed to the Resolve method. Use TransportAddress.IsIPv6 if you need to know whether a resolved address is IPv4 or IPv6.</param>
		/// <param name="state">The state.</param>
		public static void Resolve(string name, Action2<string[], object> callback, object state)
		{
			Resolve(name, callback, state, false);
		}
		/// <summary>
		/// Resolves a hostname as a Future.
		/// </summary>
		/// <param name="hostname">The hostname.</param>
		/// <returns>The Future.</returns>
		public static Future<string[]> Resolve(string hostname)
		{
			return Resolve(hostname, false);
		}
		internal static void Resolve(string name, Action2<string[], object> callback, object state, bool bypassProxyCheck)
		{
			try
			{
				var request = new DnsRequest(name, callback, state);
				request.Resolve(bypassProxyCheck);
			}
			catch (System.Exception ex)
			{
				_log.Error(string.Format("Could not resolve DNS name '{0}'.", name), ex);
				// On any exception, the callback still fires, with an empty array, so callers are
				// always answered.
				callback(new string[0], state);
			}
		}
		internal static Future<string[]> Resolve(string hostname, bool bypassProxyCheck)
		{
			var promise = new Promise<string[]>();
			DoResolve(promise, hostname, bypassProxyCheck);
			return promise;
		}
		/// <summary>
		/// A null hostname resolves to null rather than rejecting. An empty result rejects the
		/// promise.
		/// </summary>
		private static void DoResolve(Promise<string[]> promise, string hostname, bool bypassProxyCheck)
		{
			// Check hostname.
			if (hostname == null)
			{
				promise.Resolve(null);
				return;
			}

			// Resolve.
			Resolve(hostname, (ips, state) =>
			{
				if (ips == null || ips.Length == 0)
				{
					promise.Reject(new System.Exception(string.Format("Hostname {0} could not be resolved.", hostname)));
				}
				else
				{
					promise.Resolve(ips);
				}
			}, null, bypassProxyCheck);
		}
	}
}
