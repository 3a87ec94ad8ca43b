using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class CallbackState
	{
		// Properties

		public SingleAction<object> Callback { get; set; }
		public object State { get; set; }

		// Methods
		
		public void Execute()
		{
			if (Callback != null)
				Callback(State);
		}

		// Constructors

		public CallbackState(SingleAction<object> callback, object state)
		{
			Callback = callback;
			State = state;
		}
	}
}
