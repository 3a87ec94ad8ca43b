namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Defines a log provider that writes to <see cref="System.Diagnostics.Trace" />.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class TraceLogProvider : LogProvider
	{
		/// <summary>
		/// Creates a new trace log provider that will use the Info log level.
		/// </summary>
		public TraceLogProvider()
			: this(LogLevel.Info)
		{
		}
		/// <summary>
		/// Creates a new trace log provider with the specified <see cref="LogLevel" />.
		/// </summary>
		/// <param name="level">The log level.</param>
		public TraceLogProvider(LogLevel level)
		{
			Level = level;
		}
		/// <summary>
		/// Performs the logging of the given log event. Like a delegate, this method 
		/// is called when an event is to be logged.
		/// </summary>
		/// <param name="logEvent">The log event.</param>
		protected override void DoLog(LogEvent logEvent)
		{
			System.Diagnostics.Trace.WriteLine(GenerateLogLine(logEvent));
		}
	}
}
