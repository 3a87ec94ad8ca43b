using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Arguments used in the unhandled exception event handler.
    /// </summary>
    [ComVisible(true)]
    public class UnhandledExceptionArgs
    {
        /// <summary>
        /// Set only in the constructor; Handled is the one field callers can change.
        /// </summary>
        private Exception _Exception;

        /// <summary>
        /// Has the exception been handled?
        /// </summary>
        public bool Handled { get; set; }

        /// <summary>
        /// The exception.
        /// </summary>
        public Exception Exception { get { return _Exception; } }

        /// <summary>
        /// Create unhandled exception arguments.
        /// </summary>
        public UnhandledExceptionArgs(Exception exception)
        {
            // No null check; a null exception is stored as given.
            _Exception = exception;
        }
    }
}
