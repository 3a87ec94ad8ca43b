using System;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public abstract class LogProvider
	{
		// Properties & Fields
		
		public LogLevel Level { get; set; }

		public bool IsDebugEnabled { get { return IsEnabled(LogLevel.Debug); } private set {} }
		public bool IsInfoEnabled { get { return IsEnabled(LogLevel.Info); } private set {} }
		public bool IsWarnEnabled { get { return IsEnabled(LogLevel.Warn); } private set {} }
		public bool IsErrorEnabled { get { return IsEnabled(LogLevel.Error); } private set {} }
		public bool IsFatalEnabled { get { return IsEnabled(LogLevel.Fatal); } private set {} }
		
		// Virtual Methods
		
		protected abstract void Log(LogLevel level, string message);
		protected abstract void Log(LogLevel level, string message, Exception ex);
		public abstract void WriteLine(string text);
		
		// Constructors
		
		public LogProvider()
		{
			this.Level = LogLevel.None;
		}
		
		// Helpers
		
		protected bool IsEnabled(LogLevel level)
		{
			return (level >= this.Level);
		}

		private void _Log(LogLevel level, string message)
		{
			if (IsEnabled(level))
			{
				try
				{
					this.Log(level, message);
				}
				catch
				{
				}
			}
		}
		
		private void _Log(LogLevel level, string message, Exception ex)
		{
			if (IsEnabled(level))
			{
				try
				{
					this.Log(level, message, ex);
				}
				catch
				{
				}
			}
		}
		
		// Real Methods

		public void Debug(string message) { _Log(LogLevel.Debug, message); }
		public void Info(string message) { _Log(LogLevel.Info, message); }
		public void Warn(string message) { _Log(LogLevel.Warn, message); }
		public void Error(string message) { _Log(LogLevel.Error, message); }
		public void Fatal(string message) { _Log(LogLevel.Fatal, message); }

		public void Debug(string message, Exception ex) { _Log(LogLevel.Debug, message, ex); }
		public void Info(string message, Exception ex) { _Log(LogLevel.Info, message, ex); }
		public void Warn(string message, Exception ex) { _Log(LogLevel.Warn, message, ex); }
		public void Error(string message, Exception ex) { _Log(LogLevel.Error, message, ex); }
		public void Fatal(string message, Exception ex) { _Log(LogLevel.Fatal, message, ex); }

		public void DebugFormat(string format, params string[] args) { try { Debug(string.Format(format, args)); } catch { } }
		public void InfoFormat(string format, params string[] args) { try { Info(string.Format(format, args)); } catch { } }
		public void WarnFormat(string format, params string[] args) { try { Warn(string.Format(format, args)); } catch { } }
		public void ErrorFormat(string format, params string[] args) { try { Error(string.Format(format, args)); } catch { } }
		public void FatalFormat(string format, params string[] args) { try { Fatal(string.Format(format, args)); } catch { } }

		public static string GetPrefix(LogLevel level, bool includeTimestamp)
		{
			string result = GetPrefixLevel(level);
			if(includeTimestamp)
				result = string.Format("{0} {1}", result, GetPrefixTimestamp(DateTime.UtcNow));
			return result;
		}
		
		public static string GetPrefixLevel(LogLevel level)
		{
			switch (level)
			{
				case LogLevel.None: return "NONE ";
				case LogLevel.Debug: return "DEBUG";
				case LogLevel.Info: return "INFO ";
				case LogLevel.Warn: return "WARN ";
				case LogLevel.Error: return "ERROR";
				case LogLevel.Fatal: return "FATAL";
				
				default: return "?????";
			}
		}
		
		public static string GetPrefixTimestamp(DateTime timestamp)
		{
			string yyyy = timestamp.Year.ToString();
			string mm = timestamp.Month.ToString();
			string dd = timestamp.Day.ToString();
			string hh = timestamp.Hour.ToString();
			string nn = timestamp.Minute.ToString();
			string ss = timestamp.Second.ToString();
			while (yyyy.Length < 4) yyyy = "0" + yyyy;
			while (mm.Length < 2) mm = "0" + mm;
			while (dd.Length < 2) dd = "0" + dd;
			while (hh.Length < 2) hh = "0" + hh;
			while (nn.Length < 2) nn = "0" + nn;
			while (ss.Length < 2) ss = "0" + ss;
			return string.Format("{0}/{1}/{2}-{3}:{4}:{5}", yyyy, mm, dd, hh, nn, ss);
		}

		// LogProvider
		
		public void FormatAndWriteLine(string format, params string[] args) { try { WriteLine(string.Format(format, args)); } catch { } }
	}
}
