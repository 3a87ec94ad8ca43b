/*
 * Carries one log record (time, tag, scope, level, message, exception, thread id) and converts it
 * to JSON, back from JSON, or to one formatted text line. Levels map to lowercase names in both
 * directions, and anything unmatched becomes "none" or None. A JSON round trip keeps only the
 * exception's message, which is read back as a plain Exception, so its type and stack trace are
 * lost.
 */
namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Defines a logging event.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class LogEvent
	{
		public System.DateTime Timestamp
		{
			get;
			set;
		}
		public string Tag
		{
			get;
			set;
		}
		/// <summary>
		/// The getter and the private setter both go through Level, so only one level value is
		/// stored.
		/// </summary>
		public LogLevel LogLevel
		{
			get
			{
				return Level;
			}
			private set
			{
				Level = value;
			}
		}
		public string Scope
		{
			get;
			set;
		}
		/// <summary>
		/// The log level.
		/// </summary>
		public LogLevel Level
		{
			get;
			set;
		}
		/// <summary>
		/// The log message.
		/// </summary>
		public string Message
		{
			get;
			set;
		}
		/// <summary>
		/// The exception.
		/// </summary>
		public System.Exception Exception
		{
			get;
			set;
		}
		/// <summary>
		/// The thread id.
		/// </summary>
		public long ThreadId
		{
			get;
			set;
		}
		/// <summary>
		/// Lets FromJson create an empty instance and then fill its properties one JSON key at a
		/// time.
		/// </summary>
		private LogEvent()
		{
		}
		/// <summary>
		/// Initializes a new instance of the <see cref="VALMEBEX.IceLink.LogEvent"/> class.
		/// </summary>
		public LogEvent(System.DateTime timestamp, string tag, string scope, LogLevel level, string message, System.Exception exception, long threadId)
		{
			Timestamp = timestamp;
			Tag = tag;
			Scope = scope;
			Level = level;
			Message = message;
			Exception = exception;
			ThreadId = threadId;
		}
		/// <summary>
		/// Converts the instance to JSON.
		/// </summary>
		public string ToJson()
		{
			return ToJson(this);
		}
		/// <summary>
		/// Converts a log event to JSON.
		/// </summary>
		/// <param name="logEvent">The log event.</param>
		public static string ToJson(LogEvent logEvent)
		{
			// Timestamp, level and thread id are always written. Tag, scope, message and exception
			// are written only when non-null.
			return JsonSerializer.SerializeObject(logEvent, (LogEvent le, System.Collections.Generic.Dictionary<string, string> jsonObj) =>
			{
				jsonObj["timestamp"] = JsonSerializer.SerializeString(Iso8601Timestamp.DateTimeToIso8601(logEvent.Timestamp));
				if (logEvent.Tag != null)
				{
					jsonObj["tag"] = JsonSerializer.SerializeString(logEvent.Tag);
				}
				if (logEvent.Scope != null)
				{
					jsonObj["scope"] = JsonSerializer.SerializeString(logEvent.Scope);
				}
				jsonObj["level"] = JsonSerializer.SerializeString(LogEvent.LogLevelToString(logEvent.Level));
				if (logEvent.Message != null)
				{
					jsonObj["message"] = JsonSerializer.SerializeString(logEvent.Message);
				}
				if (logEvent.Exception != null)
				{
					// Only the exception's Message is stored, not its type or stack trace.
					jsonObj["exception"] = JsonSerializer.SerializeString(logEvent.Exception.Message);
				}
				jsonObj["threadId"] = JsonSerializer.SerializeLong(logEvent.ThreadId);
			});
		}
		/// <summary>
		/// Converts the JSON to an instance.
		/// </summary>
		/// <param name="logEventJson">The log event JSON.</param>
		public static LogEvent FromJson(string logEventJson)
		{
			return JsonSerializer.DeserializeObject(logEventJson, () =>
			{
				return new LogEvent();
			}, (LogEvent logEvent, string key, string valueJson) =>
			{
				// Null keys are skipped. Unknown keys match no case and are ignored.
				if (key == null)
				{
					return;
				}
				switch (key)
				{
					case "timestamp":
						logEvent.Timestamp = Iso8601Timestamp.Iso8601ToDateTime(JsonSerializer.DeserializeString(valueJson));
						break;

					case "tag":
						logEvent.Tag = JsonSerializer.DeserializeString(valueJson);
						break;

					case "scope":
						logEvent.Scope = JsonSerializer.DeserializeString(valueJson);
						break;

					case "level":
						logEvent.Level = LogEvent.StringToLogLevel(JsonSerializer.DeserializeString(valueJson));
						break;

					case "message":
						logEvent.Message = JsonSerializer.DeserializeString(valueJson);
						break;

					case "exception":
						// Rebuilds the exception as a plain Exception that carries only the stored
						// message.
						logEvent.Exception = new System.Exception(JsonSerializer.DeserializeString(valueJson));
						break;

					case "threadId":
						// DeserializeLong returns a nullable, so .Value throws if "threadId" is
						// not a number.
						logEvent.ThreadId = JsonSerializer.DeserializeLong(valueJson).Value;
						break;

				}
			});
		}
		private static string LogLevelToString(LogLevel logLevel)
		{
			switch (logLevel)
			{
				case LogLevel.Verbose:
					return "verbose";

				case LogLevel.Debug:
					return "debug";

				case LogLevel.Info:
					return "info";

				case LogLevel.Warn:
					return "warn";

				case LogLevel.Error:
					return "error";

				case LogLevel.Fatal:
					return "fatal";

			}
			// Any level without a case, including None, is written as "none".
			return "none";
		}
		private static LogLevel StringToLogLevel(string logLevelString)
		{
			if (logLevelString != null)
			{
				switch (logLevelString)
				{
					case "verbose":
						return LogLevel.Verbose;

					case "debug":
						return LogLevel.Debug;

					case "info":
						return LogLevel.Info;

					case "warn":
						return LogLevel.Warn;

					case "error":
						return LogLevel.Error;

					case "fatal":
						return LogLevel.Fatal;

				}
			}
			// Null or unrecognised strings give None. Matching is case-sensitive, so "Info" gives
			// None rather than Info.
			return LogLevel.None;
		}
		/// <summary>
		/// Returns a <see cref="System.String" /> that represents this instance.
		/// </summary>
		/// <returns>A <see cref="System.String" /> that represents this instance.</returns>
		public override string ToString()
		{
			var prefix = LogProvider.GetProduct();
			var logEventFormat = "[{0}][{1}][{2}] {3} [{4}][{5}] {6} {7}";
			// The fields are product prefix, a constant 0, thread id, level string, tag, scope,
			// formatted timestamp and message. A null tag or scope prints "-", so tag null with
			// scope "ice" gives "[-][ice]".
			var logEventText = string.Format(logEventFormat, prefix, 0, ThreadId, LogProvider.GetLogLevelString(Level), Tag == null ? "-" : Tag, Scope == null ? "-" : Scope, LogProvider.GetPrefixTimestamp(Timestamp), Message);
			if (Exception != null)
			{
				// The exception's full ToString, including its stack trace, goes on its own line
				// after the message.
				logEventText += string.Format("\n{0}", Exception.ToString());
			}
			return logEventText;
		}
	}
}
