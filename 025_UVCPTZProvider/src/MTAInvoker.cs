/*
 * Runs a callback on a thread-pool thread, either blocking until it finishes and rethrowing any
 * failure, or fire-and-forget with failures discarded; IsRequired tells whether the calling thread
 * is single-threaded apartment.
 */
using System;
using System.Threading;
using Microsoft.VisualBasic.CompilerServices;

namespace UVCPTZProvider
{
    internal class MTAInvoker
    {
        public static void Invoke(WaitCallback callback)
        {
            Exception e = null;
            AutoResetEvent done = new AutoResetEvent(false);
            ThreadPool.QueueUserWorkItem((state) =>
             {
                 try
                 {
                     callback(null);
                 }
                 catch (Exception exception)
                 {
                     ProjectData.SetProjectError(exception);
                     Exception ex = exception;
                     e = ex;
                     ProjectData.ClearProjectError();
                 }
                 finally
                 {
                     // Set in finally so WaitOne below returns even when the callback throws.
                     done.Set();
                 }
             }
         );
            done.WaitOne();
            done.Close();
            if (e != null)
            {
                // Wraps the captured exception, keeping it as the inner exception so the worker's
                // stack trace survives.
                throw new Exception(e.Message, e);
            }
        }

        public static void BeginInvoke(WaitCallback callback)
        {
            ThreadPool.QueueUserWorkItem((state) =>
            {
                try
                {
                    callback(null);
                }
                catch (Exception exception)
                {
                    ProjectData.SetProjectError(exception);
                    // The exception is cleared and dropped, so the caller never learns of it.
                    ProjectData.ClearProjectError();
                }
            }
        );
        }

        public static bool IsRequired()
        {
            return Thread.CurrentThread.GetApartmentState() == ApartmentState.STA;
        }
    }
}
