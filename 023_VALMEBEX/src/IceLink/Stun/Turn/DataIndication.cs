using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink.Stun.Turn
{
	/// <summary>
	/// Data indication.
	/// </summary>
	[ComVisible(true)]
	public class DataIndication
		: DataMessage
	{
		/// <summary>
		/// Constructs a data indication.
		/// </summary>
		public DataIndication()
			: base(MessageType.Indication, GenerateTransactionId())
		{

		}
	}
}
