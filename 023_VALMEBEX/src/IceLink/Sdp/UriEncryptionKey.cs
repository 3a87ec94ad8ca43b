using System;
using System.Text;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Sdp
{
	/// <summary>
	/// An SDP session description URI encryption key.
	/// </summary>
	[ComVisible(true)]
	public class UriEncryptionKey : EncryptionKey
	{
		/// <summary>
		/// Gets or sets the URI.
		/// </summary>
		public Uri Uri
		{
			get;
			private set;
		}

		/// <summary>
		/// Creates a new URI encryption key.
		/// </summary>
		/// <param name="uri">The URI.</param>
		public UriEncryptionKey(Uri uri)
		{
			// Unlike the other constructors here, this one checks its argument before assigning
			// anything.
			if (uri == null)
			{
				throw new Exception("uri cannot be null.");
			}
			Uri = uri;
		}

		/// <summary>
		/// Renders the encryption key as SDP.
		/// </summary>
		/// <returns>The SDP representation of the encryption key.</returns>
		internal override string GetMethodAndValue()
		{
			StringBuilder builder = new StringBuilder();
			builder.Append("uri:");
			// The text comes from Uri.ToString, which can differ from the original input, for
			// example in escaping.
			builder.Append(Uri.ToString());
			return builder.ToString();
		}
	}
}
