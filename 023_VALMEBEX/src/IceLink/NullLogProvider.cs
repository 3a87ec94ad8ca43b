namespace VALMEBEX.IceLink
{
	/// <summary>
	/// An implementation of LogProvider that doesn't do any work.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class NullLogProvider : LogProvider
	{

		/// <summary>
		/// Discards every event.
		/// </summary>
		protected override void DoLog(LogEvent logEvent)
		{

		}

	}

}
