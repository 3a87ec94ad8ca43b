using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class BooleanHolder
	{
		// Properties
		
		public bool Value { get; set; }
		
		// Constructors
		
		public BooleanHolder()
		{
		}
		
		public BooleanHolder(bool value)
		{
			Value = value;
		}
	}
}
