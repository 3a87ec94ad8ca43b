/*
 * Log provider that discards every line and message written to it.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX
{
  [ComVisible(true)]
  public class NullLogProvider : LogProvider
  {
    public override void WriteLine( string text ){}

    protected override void Log( LogLevel level, string message ) { }

    protected override void Log( LogLevel level, string message, Exception ex ) { }
  }
}
