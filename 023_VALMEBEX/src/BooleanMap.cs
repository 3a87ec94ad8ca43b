using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif	
	public class BooleanMap : Dictionary<string, bool>
	{}
}
