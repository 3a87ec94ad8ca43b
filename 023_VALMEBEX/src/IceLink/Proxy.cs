using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The result of an HTTP(s) request against a hyperlink to determine
	/// whether it currently needs a proxy or needs proxy authentication.
	/// </summary>
	[ComVisible(true)]
	public class ProxyAuthCheckResult
	{
		#region Strong Properties

		/// <summary>
		/// Gets whether the proxy on the network is requiring proxy authentication.
		/// </summary>
		public bool NeedsAuthentication { get; set; }

		/// <summary>
		/// Gets the IP address of the proxy that the network is using.
		/// </summary>
		public string ProxyIPAddress
		{
			// Only the first address is reported; callers needing all of them should read
			// ProxyIPAddresses.
			get
			{
				var proxyIPAddresses = ProxyIPAddresses;
				if (proxyIPAddresses != null && proxyIPAddresses.Length > 0)
				{
					return proxyIPAddresses[0];
				}
				return null;
			}
		}

		/// <summary>
		/// Gets the IP addresses of the proxy that the network is using.
		/// </summary>
		public string[] ProxyIPAddresses { get; set; }

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="ProxyAuthCheckResult" />
		/// class.
		/// </summary>
		public ProxyAuthCheckResult(bool needsAuthentication, string[] proxyIPAddresses)
		{
			NeedsAuthentication = needsAuthentication;
			ProxyIPAddresses = proxyIPAddresses;
		}

		#endregion
	}

	/// <summary>
	/// A <see cref="Proxy" /> provides helpers around working with proxies
	/// (including helpers for management of proxy credentials). A helpful site
	/// for testing proxies is <a href=
	/// "http://proxytest.theartofweb.com/">http://proxytest.theartofweb.com/</a>.
	/// </summary>
	[ComVisible(true)]
	public class Proxy
	{
		/// <summary>
		/// The proxy credentials cache.
		/// </summary>
		private static ProxyCredentialsCache _ProxyCredentialsCache = new ProxyCredentialsCache();

		#region Methods

		/// <summary>
		/// Gets proxy credentials.
		/// </summary>
		public static ProxyCredentials GetCredentials(string proxyIPAddress)
		{
			return _ProxyCredentialsCache.GetCredentials(proxyIPAddress);
		}

		/// <summary>
		/// Sets proxy credentials.
		/// </summary>
		public static void SetCredentials(string proxyIPAddress, ProxyCredentials proxyCredentials)
		{
			_ProxyCredentialsCache.SetCredentials(proxyIPAddress, proxyCredentials);
		}

		/// <summary>
		/// Sets proxy credentials.
		/// </summary>
		public static void SetCredentials(string[] proxyIPAddresses, ProxyCredentials proxyCredentials)
		{
			_ProxyCredentialsCache.SetCredentials(proxyIPAddresses, proxyCredentials);
		}

		/// <summary>
		/// Imports a proxy credentials cache from JSON.
		/// </summary>
		public static void ImportCredentials(string credentialsJson)
		{
			// A null result from parsing keeps the current cache instead of clearing it; a
			// non-null result replaces it whole, default included.
			_ProxyCredentialsCache = ProxyCredentialsCache.FromJson(credentialsJson) ?? _ProxyCredentialsCache;
		}

		/// <summary>
		/// Exports a proxy credentials cache to JSON.
		/// </summary>
		public static string ExportCredentials()
		{
			return _ProxyCredentialsCache.ToJson();
		}

		/// <summary>
		/// Checks for proxy authentication. First attempts to determine the IP
		/// address of the proxy server that the web is using. Then determines
		/// if the proxy server requires authentication.
		/// </summary>
		public static Future<ProxyAuthCheckResult> AuthCheck(string url)
		{
			return AuthCheck(new Promise<ProxyAuthCheckResult>(), url);
		}
		private static Future<ProxyAuthCheckResult> AuthCheck(Promise<ProxyAuthCheckResult> promise, string url)
		{
			// The promise is returned at once and settled later from the response callback.
			HttpTransferFactory.GetHttpTransfer().SendAsync(new HttpRequestArgs()
			{
				Method = HttpMethod.Get,
				Url = url
			},
			(response) =>
			{
				// Only a transport failure rejects; every HTTP status resolves the promise.
				if (response.Exception != null)
				{
					promise.Reject(response.Exception);
				}
				else if (response.StatusCode == 407)
				{
					// Status 407 is the HTTP "proxy authentication required" reply, so
					// authentication is reported as needed on every path below, with or without
					// addresses.
					Uri uri = null;

					// An unparsable URL is not an error here; the result just carries no
					// addresses.
					try { uri = new Uri(url); }
					catch { }

					if (uri == null)
					{
						promise.Resolve(new ProxyAuthCheckResult(true, null));
						return;
					}

					// The host of the requested URL is resolved, and those addresses are reported
					// as the proxy's.
					Dns.Resolve(uri.DnsSafeHost).Then((proxyIPAddress) =>
					{
						promise.Resolve(new ProxyAuthCheckResult(true, proxyIPAddress));
					},
					(ex) =>
					{
						// A lookup failure still resolves with authentication needed and no
						// addresses.
						promise.Resolve(new ProxyAuthCheckResult(true, null));
					});
				}
				else
				{
					// Any status other than 407, errors included, counts as no authentication
					// needed.
					promise.Resolve(new ProxyAuthCheckResult(false, null));
				}
			});
			return promise;
		}

		#endregion
	}
}
