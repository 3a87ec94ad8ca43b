using System.Diagnostics;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a <see cref="ILogProvider" /> backed by the operating system's debug logger.
	/// </summary>
	[ComVisible(true)]
	public class DebugLogProvider : LogProvider
	{
		/// <summary>
		/// Initializes a new instance of the <see cref="DebugLogProvider" /> class.
		/// </summary>
		public DebugLogProvider() : this(LogLevel.Info)
		{
		}

		/// <summary>
		/// Initializes a new instance of the <see cref="DebugLogProvider" /> class.
		/// </summary>
		/// <param name="level">The log level.</param>
		public DebugLogProvider(LogLevel level)
		{
			// The default constructor passes Info as the level.
			Level = level;
		}

		/// <summary>
		/// Logs the specified <see cref="LogEvent" />.
		/// </summary>
		/// <param name="logEvent">The <see cref="LogEvent" />.</param>
		protected override void DoLog(LogEvent logEvent)
		{
			// Debug.WriteLine only writes when the calling build defines the DEBUG symbol, so
			// release builds may produce no output.
			Debug.WriteLine(GenerateLogLine(logEvent));
		}
	}
}
