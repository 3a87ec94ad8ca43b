/*
 * Log provider with a default level of Warn that turns each message into one line and passes it to
 * WriteLine, prefixed by LogProvider.GetPrefix; any exception is appended after a newline.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
	[ComVisible(true)]
	public class DebugLogProvider : LogProvider
	{
		public DebugLogProvider() : this(LogLevel.Warn) { }
		public DebugLogProvider(LogLevel level)
		{
			this.Level = level;
		}
		public override void WriteLine(string text)
		{
		}
		protected override void Log(LogLevel level, string message, System.Exception ex)
		{
			Log(level, string.Format("{0}\n{1}", message, ex));
		}
		protected override void Log(LogLevel level, string message)
		{
			string text = string.Format("{0} {1}", LogProvider.GetPrefix(level, true), message);
			this.WriteLine(text);
		}
	}
}
