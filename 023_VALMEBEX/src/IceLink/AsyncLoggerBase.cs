/*
 * Logs messages under one fixed tag. The message overloads go through DoLog, which stamps each
 * event with UTC time, tag, scope, level, message, exception and the calling managed thread id,
 * then passes it to the subclass's DoQueueLogEvent. Log(LogEvent) queues an event that has already
 * been built. Subclasses decide when queued events are delivered. The static ProcessLogEvent
 * helper filters each event by its tag's configured level and sends it to every configured
 * provider.
 */
using System;
using System.Runtime.CompilerServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Base class for an async logger.
	/// </summary>
	internal abstract class AsyncLoggerBase : ILog
	{
		#region Properties

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsVerboseEnabled { get { return IsLogEnabled(LogLevel.Verbose); } }

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsDebugEnabled { get { return IsLogEnabled(LogLevel.Debug); } }

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsInfoEnabled { get { return IsLogEnabled(LogLevel.Info); } }

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsWarnEnabled { get { return IsLogEnabled(LogLevel.Warn); } }

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsErrorEnabled { get { return IsLogEnabled(LogLevel.Error); } }

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsFatalEnabled { get { return IsLogEnabled(LogLevel.Fatal); } }

		/// <summary>
		/// The log tag.
		/// </summary>
		public string Tag { get; private set; }

		#endregion

		#region Constructors

		/// <summary>
		/// Initializes a new instance of the <see cref="AsyncLoggerBase" /> class.
		/// </summary>
		public AsyncLoggerBase(string tag)
		{
			// The tag is the key for every level lookup in LogConfiguration, so a null tag is
			// rejected before the instance can exist.
			if (tag == null)
			{
				throw new Exception("The tag parameter cannot be null.");
			}

			Tag = tag;
		}

		#endregion

		#region Methods

		/// <summary>
		/// Returns true if the level is currently enabled.
		/// </summary>
		public bool IsLogEnabled(LogLevel level)
		{
			// A level is enabled when the tag's configured level compares less than or equal to
			// it. If the configured level is exactly Warn, Warn itself passes.
			var logLevel = LogConfiguration.GetTagLogLevel(Tag);
			return (logLevel <= level);
		}

		/// <summary>
		/// Each group of four overloads differs only in whether scope and exception are supplied;
		/// any omitted argument is passed to DoLog as null.
		/// </summary>
		public void Verbose(string message)
		{
			DoLog(LogLevel.Verbose, null, message, null);
		}
		public void Verbose(string scope, string message)
		{
			DoLog(LogLevel.Verbose, scope, message, null);
		}
		public void Verbose(string message, Exception ex)
		{
			DoLog(LogLevel.Verbose, null, message, ex);
		}
		public void Verbose(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Verbose, scope, message, ex);
		}

		public void Debug(string message)
		{
			DoLog(LogLevel.Debug, null, message, null);
		}
		public void Debug(string scope, string message)
		{
			DoLog(LogLevel.Debug, scope, message, null);
		}
		public void Debug(string message, Exception ex)
		{
			DoLog(LogLevel.Debug, null, message, ex);
		}
		public void Debug(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Debug, scope, message, ex);
		}

		public void Info(string message)
		{
			DoLog(LogLevel.Info, null, message, null);
		}
		public void Info(string scope, string message)
		{
			DoLog(LogLevel.Info, scope, message, null);
		}
		public void Info(string message, Exception ex)
		{
			DoLog(LogLevel.Info, null, message, ex);
		}
		public void Info(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Info, scope, message, ex);
		}

		public void Warn(string message)
		{
			DoLog(LogLevel.Warn, null, message, null);
		}
		public void Warn(string scope, string message)
		{
			DoLog(LogLevel.Warn, scope, message, null);
		}
		public void Warn(string message, Exception ex)
		{
			DoLog(LogLevel.Warn, null, message, ex);
		}
		public void Warn(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Warn, scope, message, ex);
		}

		public void Error(string message)
		{
			DoLog(LogLevel.Error, null, message, null);
		}
		public void Error(string scope, string message)
		{
			DoLog(LogLevel.Error, scope, message, null);
		}
		public void Error(string message, Exception ex)
		{
			DoLog(LogLevel.Error, null, message, ex);
		}
		public void Error(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Error, scope, message, ex);
		}

		public void Fatal(string message)
		{
			DoLog(LogLevel.Fatal, null, message, null);
		}
		public void Fatal(string scope, string message)
		{
			DoLog(LogLevel.Fatal, scope, message, null);
		}
		public void Fatal(string message, Exception ex)
		{
			DoLog(LogLevel.Fatal, null, message, ex);
		}
		public void Fatal(string scope, string message, Exception ex)
		{
			DoLog(LogLevel.Fatal, scope, message, ex);
		}

		/// <summary>
		/// The event is queued as given, without a new timestamp, tag or thread id, so filtering
		/// later uses the event's own Tag rather than this logger's.
		/// </summary>
		public void Log(LogEvent logEvent)
		{
			DoQueueLogEvent(logEvent);
		}

		/// <summary>
		/// Plain Log calls without a level are recorded at Info.
		/// </summary>
		public void Log(string message)
		{
			DoLog(LogLevel.Info, null, message, null);
		}
		public void Log(string scope, string message)
		{
			DoLog(LogLevel.Info, scope, message, null);
		}

		/// <summary>
		/// No level check happens here, so an event is built and queued even when its level is
		/// disabled; filtering waits until ProcessLogEvent. Time and thread id are captured on the
		/// calling thread before queuing.
		/// </summary>
		protected void DoLog(LogLevel level, string scope, string message, Exception exception)
		{
			DoQueueLogEvent(
				new LogEvent(
					DateTime.UtcNow,
					Tag,
					scope,
					level,
					message,
					exception,
					ManagedThread.CurrentThreadId));
		}

		/// <summary>
		/// LogConfiguration is read when the event is processed, not when it is queued. A level
		/// change in between therefore decides whether an already queued event is written.
		/// </summary>
		protected static void ProcessLogEvent(LogEvent logEvent)
		{
			var hasProviders = LogConfiguration.HasProviders;
			var tagLogLevel = LogConfiguration.GetTagLogLevel(logEvent.Tag);

			// The event is dropped without notice when there are no providers or when the tag's
			// configured level is above the event's level.
			if (hasProviders && (tagLogLevel <= logEvent.Level))
			{
				var logProviders = LogConfiguration.LogProviders;
				foreach (var logProvider in logProviders)
				{
					logProvider.Log(logEvent);
				}
			}
		}

		/// <summary>
		/// Subclasses supply the queuing and delivery strategy here.
		/// </summary>
		protected abstract void DoQueueLogEvent(LogEvent logEvent);

		public abstract void Flush();

		#endregion
	}
}
