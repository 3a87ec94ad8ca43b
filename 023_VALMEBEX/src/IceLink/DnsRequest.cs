namespace VALMEBEX.IceLink
{
	[System.Runtime.InteropServices.ComVisible(true)]
	public class DnsRequest
	{
		public string Name
		{
			get;
			private set;
		}
		public Action2<string[], object> Callback
		{
			get;
			private set;
		}
		public object State
		{
			get;
			private set;
		}
		public DnsRequest(string name, Action2<string[], object> callback, object state)
		{
			Name = name;
			Callback = callback;
			State = state;
		}
		public void Resolve()
		{
			Resolve(false);
		}
		internal void Resolve(bool bypassProxyCheck)
		{
			// Flag to indicate whether a resolve process has been started.
			bool resolveStarted = false;

			if (!bypassProxyCheck && !TcpSocket.DisableProxy)
			{
				try
				{
					// Create URI for check.
					var uri = new System.Uri("http://" + Name);

					// Check whether bypassed.
					if (!System.Net.WebRequest.DefaultWebProxy.IsBypassed(uri))
					{
						// Check whether there is a proxy.
						var signalingProxy = System.Net.WebRequest.DefaultWebProxy.GetProxy(uri);
						if (signalingProxy != null)
						{
							// Wait for the proxies IP to be resolved.
							resolveStarted = true;
							Dns.Resolve(signalingProxy.DnsSafeHost, true).Then(proxyIPAddresses =>
							{
								// Callback.
								Callback(proxyIPAddresses, State);
							}).Fail(ex =>
							{
								Log.Debug("Failed to DNS resolve for proxy.", ex);

								// Resolve normally.
								System.Net.Dns.BeginGetHostAddresses(Name, ResolveCallback, null);
							});
						}
					}
				}
				catch (System.PlatformNotSupportedException)
				{
					Log.Warn(".NET on this platform does not support proxying. Will not make any further attempts to test for a proxy configuration.");

					// Disable proxy checks.
					TcpSocket.DisableProxy = true;
				}
				catch (System.UriFormatException)
				{
					// Name cannot form a URI for the proxy check; resolve normally.
				}
			}

			// Check whether a resolve has been started yet.
			if (!resolveStarted)
			{
				System.Net.Dns.BeginGetHostAddresses(Name, ResolveCallback, null);
			}
		}
		private void ResolveCallback(System.IAsyncResult asyncResult)
		{
			// Parse addresses.
			var ips = new System.Collections.Generic.List<string>();
			try
			{
				foreach (var ip in System.Net.Dns.EndGetHostAddresses(asyncResult))
				{
					ips.Add(ip.ToString());
				}
			}
			catch (System.Exception ex)
			{
				Log.Error(string.Format("Could not resolve DNS name '{0}'.", Name), ex);
			}

			// Check finally.
			if (ips.Count == 0)
			{
				// When lookup fails or returns nothing, the name itself is returned, so the
				// callback never gets an empty array from here.
				ips.Add(Name);
			}

			// Call the callback.
			Callback(ips.ToArray(), State);
		}
	}
}
