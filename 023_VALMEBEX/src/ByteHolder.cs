using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif	
	public class ByteHolder
	{
		// Properties
		
		public byte Value { get; set; }
		
		// Constructors
		
		public ByteHolder()
		{
		}
		
		public ByteHolder(byte value)
		{
			Value = value;
		}
	}
}
