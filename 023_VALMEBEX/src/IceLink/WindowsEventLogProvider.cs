using System.Diagnostics;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A pre-built <c>LogProvider</c> that logs messages to the
	/// Windows event log. This class is only supported on Windows.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class WindowsEventLogProvider : LogProvider
	{
		/// <summary>
		/// Gets or sets the source to use to write to the event log.
		/// </summary>
		public string Source { get; set; }

		/// <summary>
		/// Fallback source, also used in DoLog when Source has been set to null.
		/// </summary>
		private static string DefaultSource
		{
			get
			{
				return "IceLink";
			}
		}

		/// <summary>
		/// Construct an instance of <c>WindowsEventLogProvider</c> with
		/// <c>Info</c> logging level.
		/// </summary>
		public WindowsEventLogProvider()
			: this(LogLevel.Info)
		{ }

		/// <summary>
		/// Construct an instance of <c>WindowsEventLogProvider</c> with
		/// the provided logging level.
		/// </summary>
		/// <param name="level">The logging level to use.</param>
		public WindowsEventLogProvider(LogLevel level)
			: this(level, DefaultSource)
		{ }

		/// <summary>
		/// Construct an instance of <c>WindowsEventLogProvider</c> with
		/// the provided logging level and source.
		/// </summary>
		/// <param name="level">The logging level to use.</param>
		/// <param name="source">The source to use to write to the event log.</param>
		public WindowsEventLogProvider(LogLevel level, string source)
		{
			// Level is set here so every constructor chain ends with both level and source
			// assigned.
			Level = level;
			Source = source;
		}

		/// <summary>
		/// Protected logic to log a log event object.
		/// </summary>
		/// <param name="logEvent">The log event object.</param>
		protected override void DoLog(LogEvent logEvent)
		{
			// get log event string
			var logEventString = GenerateLogLine(logEvent);

			// get log event type
			EventLogEntryType logEventType = EventLogEntryType.Information;
			// Verbose, Debug and Info all map to Information, and Fatal shares Error, because the
			// event log has no finer entry types; any unlisted level stays Information.
			switch (logEvent.Level)
			{
				case LogLevel.Verbose:
					logEventType = EventLogEntryType.Information;
					break;
				case LogLevel.Debug:
					logEventType = EventLogEntryType.Information;
					break;
				case LogLevel.Info:
					logEventType = EventLogEntryType.Information;
					break;
				case LogLevel.Warn:
					logEventType = EventLogEntryType.Warning;
					break;
				case LogLevel.Error:
					logEventType = EventLogEntryType.Error;
					break;
				case LogLevel.Fatal:
					logEventType = EventLogEntryType.Error;
					break;
			}

			// write to event log
			EventLog.WriteEntry(Source ?? DefaultSource, logEventString, logEventType);
		}
	}
}
