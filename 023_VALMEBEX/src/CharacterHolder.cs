using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class CharacterHolder
	{
		// Properties
		
		public char Value { get; set; }
		
		// Constructors
		
		public CharacterHolder()
		{
		}
		
		public CharacterHolder(char value)
		{
			Value = value;
		}
	}
}
