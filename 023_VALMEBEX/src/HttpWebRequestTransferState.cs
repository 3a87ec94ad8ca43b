/*
 * Bundles one HttpWebRequest with its request arguments, result callback and timeout timer so they
 * travel together as one object; the constructor leaves Timer unset for separate assignment.
 */
namespace VALMEBEX
{
	using System.Net;
	using System.Security.Cryptography.X509Certificates;
	
	internal class HttpWebRequestTransferState
	{
		public HttpWebRequest Request { get; set; }
		
		public HttpRequestArgs RequestArgs { get; set; }
		
		public SingleAction<HttpResponseArgs> Callback { get; set; }
		
		public TimeoutTimer Timer { get; set; }
		
		public HttpWebRequestTransferState(HttpWebRequest request, HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback)
		{
			this.Request = request;
			this.RequestArgs = requestArgs;
			this.Callback = callback;
		}
	}
}
