/*
 * Hands out HttpTransfer objects through a replaceable static factory delegate, falling back to a
 * new HttpWebRequestTransfer when no delegate is set.
 */
namespace VALMEBEX
{
	using System.Runtime.InteropServices;
	
	[ComVisible(true)]
	public class HttpTransferFactory
	{
		public static EmptyFunction<HttpTransfer> CreateHttpTransfer { get; set; }
		
		public static HttpTransfer GetHttpTransfer()
		{
			if (HttpTransferFactory.CreateHttpTransfer == null)
				HttpTransferFactory.CreateHttpTransfer = new EmptyFunction<HttpTransfer>(DefaultCreateHttpTransfer);
			var httpTransfer = HttpTransferFactory.CreateHttpTransfer();
			// A delegate that returns null also gets the default, so callers never receive null.
			if (httpTransfer == null)
				httpTransfer = DefaultCreateHttpTransfer();
			return httpTransfer;
		}
		
		internal static HttpTransfer DefaultCreateHttpTransfer()
		{
			return new HttpWebRequestTransfer();
		}
	}
}
