/*
 * Reports exceptions raised in user code: AsyncThrow logs each one with its source text, then,
 * while the static Rethrow switch is on and the exception is not a ThreadAbortException, throws a
 * wrapping exception from a thread-pool work item.
 */
using System;
using System.Threading;

namespace VALMEBEX
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class AsyncException
    {
        static bool _Rethrow = true;
        public static bool Rethrow
        {
            get
            {
                return _Rethrow;
            }
            set
            {
                _Rethrow = value;
            }
        }

        public static void AsyncThrow(Exception ex, string source)
        {
            string errorString = $"An exception in user code ({source}) was unhandled.";
            Log.Error(errorString, ex);
            if (Rethrow && !(ex is ThreadAbortException))
            {
                var exceptionMessage = $"{errorString} ({ex.Message})";
                // The wrapper keeps ex as its inner exception; because it is thrown inside the
                // queued item, AsyncThrow itself returns normally to its caller.
                ThreadPool.QueueUserWorkItem((unused) => { throw new Exception(exceptionMessage, ex); });
            }
        }
    }
}
