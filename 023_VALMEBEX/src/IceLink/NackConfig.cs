using System;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Class containing all available configuration options for Negative Acknowledgement (NACK) support.
	/// </summary>
	[ComVisible(true)]
	public class NackConfig
	{
		/// <summary>
		/// Maximum length of the send buffer.
		/// </summary>
		private int _SendBufferLength;
		/// <summary>
		/// Get or set the maximum length of the send buffer (the unacknowledged buffer for Rtp packets).
		/// </summary>
		public int SendBufferLength
		{
			get { return _SendBufferLength; }
			// A negative length is clamped to 0. For example, -5 becomes 0.
			set { _SendBufferLength = MathAssistant.Max(value, 0); }
		}

		/// <summary>
		/// Maximum length of the receive buffer.
		/// </summary>
		private int _ReceiveBufferLength;
		/// <summary>
		/// Get or set the maximum length of the receive buffer (the buffer for ordering incoming Rtp packets).
		/// </summary>
		public int ReceiveBufferLength
		{
			get { return _ReceiveBufferLength; }
			set { _ReceiveBufferLength = MathAssistant.Max(value, 0); }
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="NackConfig"/> class.
		/// </summary>
		public NackConfig()
			: this(1000, 1000)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="NackConfig"/> class.
		/// </summary>
		/// <param name="sendBufferLength">Length of the Send Buffer.</param>
		/// <param name="receiveBufferLength">Length of the Receive Buffer.</param>
		public NackConfig(int sendBufferLength, int receiveBufferLength)
		{
			// The values pass through the setters, so the clamp applies here too. The
			// parameterless constructor uses 1000 for each buffer.
			SendBufferLength = sendBufferLength;
			ReceiveBufferLength = receiveBufferLength;
		}

		/// <summary>
		/// True if buffering is disabled for NACK, which would require that data is not sent beyond the available bandwidth.
		/// </summary>
		public bool DisableBuffering
		{
			get;
			internal set;
		}
	}
}
