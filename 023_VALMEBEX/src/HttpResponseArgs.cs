/*
 * Holds an HTTP response as binary and text content, status code, headers and any exception, along
 * with the request arguments.
 */
using System;
using System.Collections.Specialized;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class HttpResponseArgs
	{
		public byte[] BinaryContent { get; set; }
		public string TextContent { get; set; }
		public int StatusCode { get; set; }
		public NameValueCollection Headers { get; private set; }
		public System.Exception Exception { get; set; }
		public HttpRequestArgs RequestArgs { get; set; }

		/// <summary>
		/// The public constructor chains here, so Headers is never null and, with a private setter,
		/// always keeps this collection.
		/// </summary>
		private HttpResponseArgs()
		{
			Headers = new NameValueCollection();
		}
		public HttpResponseArgs(HttpRequestArgs requestArgs) : this()
		{
			RequestArgs = requestArgs;
		}
	}
}
