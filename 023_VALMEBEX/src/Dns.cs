using System;
using System.Collections.Generic;
using System.Net;
using System.Linq;
using System.Net.Sockets;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public static class Dns
	{
		public static void Resolve(string name, DoubleAction<string[], object> callback, object state)
		{
			try
			{
				var request = new DnsRequest(name, callback, state);
				request.Resolve();
			}
			catch (Exception ex)
			{
				Log.Error(string.Format("Could not resolve DNS name '{0}'.", name), ex);
				callback(new string[0], state);
			}
		}
	}

#if !Xamarin
	[ComVisible(true)]
#endif
	public class DnsRequest
	{
		// Properties
		
		public string Name { get; private set; }
		public DoubleAction<string[], object> Callback { get; private set; }
		public object State { get; private set; }
		
		// Constructors
		
		public DnsRequest(string name, DoubleAction<string[], object> callback, object state)
		{
			this.Name = name;
			this.Callback = callback;
			this.State = state;
		}
		
		public void Resolve()
		{
			System.Net.Dns.BeginGetHostAddresses(Name, ResolveCallback, null);
		}
		
		// Helpers
		
		private void ResolveCallback(IAsyncResult asyncResult)
		{
			var strings = new List<string>();
			try
			{
				var ats = System.Net.Dns.EndGetHostAddresses(asyncResult);
				foreach (var at in ats)
					if (at.AddressFamily == AddressFamily.InterNetwork)
						strings.Add(at.ToString());
				foreach (var at in ats)
					if (at.AddressFamily == AddressFamily.InterNetworkV6)
						strings.Add(at.ToString());
			}
			catch (Exception ex)
			{
				Log.Error(string.Format("Could not resolve DNS name '{0}'.", Name), ex);
			}
			if(strings.Count == 0)
                strings.Add(Name);
			Callback(strings.ToArray(), State);
		}
	}
}
