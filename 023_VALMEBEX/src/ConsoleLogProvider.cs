using System;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
#if !Xamarin
	[ComVisible(true)]
#endif
	public class ConsoleLogProvider : LogProvider
	{
		// Fields
		
		object ConsoleLock = new object();
		bool _Colorize = true;
		
		// Properties
		
		public bool Colorize
		{
			get { return _Colorize; }
			set { _Colorize = value; }
		}
		
		// LogProvider
		
		public override void WriteLine(string text)
		{
			Console.WriteLine(text);
		}

		protected override void Log(LogLevel level, string message, Exception ex)
		{
			Log(level, string.Format("{0}\n{1}", message, ex));
		}
		
		protected override void Log(LogLevel level, string message)
		{
			string text = string.Format("{0} {1}", GetPrefix(level, true), message);
			if (Colorize)
			{
				lock (ConsoleLock)
				{
					Console.BackgroundColor = GetBackgroundColor(level);
					Console.ForegroundColor = GetForegroundColor(level);
					WriteLine(text);
					Console.ResetColor();
				}
			}
			else
			{
				WriteLine(text);
			}
		}
		
		// Constructors
		
		public ConsoleLogProvider()
			: this(LogLevel.Warn)
		{
		}
		
		public ConsoleLogProvider(LogLevel level)
		{
			this.Level = level;
		}
		
		// Helpers
		
		System.ConsoleColor GetBackgroundColor(LogLevel level)
		{
			switch (level)
			{
				case LogLevel.Debug: return ConsoleColor.Black;
				case LogLevel.Info: return ConsoleColor.Black;
				case LogLevel.Warn: return ConsoleColor.Black;
				case LogLevel.Error: return ConsoleColor.Black;
				case LogLevel.Fatal: return ConsoleColor.Red;
				
				default: return ConsoleColor.Black;
			}
		}
		
		System.ConsoleColor GetForegroundColor(LogLevel level)
		{
			switch (level)
			{
				case LogLevel.Debug: return ConsoleColor.Green;
				case LogLevel.Info: return ConsoleColor.White;
				case LogLevel.Warn: return ConsoleColor.Yellow;
				case LogLevel.Error: return ConsoleColor.Red;
				case LogLevel.Fatal: return ConsoleColor.White;

				default: return ConsoleColor.White;
			}
		}
	}
}
