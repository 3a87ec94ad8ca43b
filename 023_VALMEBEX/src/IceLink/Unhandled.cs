using System;
using System.Diagnostics.CodeAnalysis;
using System.Runtime.ExceptionServices;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Helpers for handling unhandled exceptions.
    /// </summary>
    [ComVisible(true)]
    public class Unhandled
    {
        /// <summary>
        /// Logs an exception.
        /// </summary>
        public static void LogException(System.Exception ex, string source)
        {
            // A null source is concatenated as empty text.
            Log.Error("An exception in user code (" + source + ") was unhandled.", ex);
        }
    }
}
