using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents the eventual result of an asynchronous computation.
    /// </summary>
    [ComVisibleAttribute(true)]
    public abstract class Future<T> : FutureBase<T> where T : class
    {
        /// <summary>
        /// Only build on this class.
        /// </summary>
        protected Future()
            : base()
        {
        }

        /// <summary>
        /// An action to call on resolve.
        /// </summary>
        /// <param name="resolveAction">The action to call.</param>
        public abstract Future<T> Then(Action1<T> resolveAction);

        /// <summary>
        /// A function that returns a new future to call on resolve.
        /// </summary>
        /// <typeparam name="R">The type of the returned future.</typeparam>
        /// <param name="resolveFunction">The function to call.</param>
        public abstract Future<R> Then<R>(Function1<T, Future<R>> resolveFunction) where R : class;

        /// <summary>
        /// An action to call on resolve or reject.
        /// </summary>
        /// <param name="resolveAction">The action to call on resolve.</param>
        /// <param name="rejectAction">The action to call on reject.</param>
        public abstract Future<T> Then(Action1<T> resolveAction, Action1<Exception> rejectAction);

        /// <summary>
        /// A function to call on resolve or reject that returns a new future.
        /// </summary>
        /// <typeparam name="R">The type of the returned future.</typeparam>
        /// <param name="resolveFunction">The function to call on resolve.</param>
        /// <param name="rejectAction">The action to call on reject.</param>
        public abstract Future<R> Then<R>(Function1<T, Future<R>> resolveFunction, Action1<Exception> rejectAction) where R : class;

        /// <summary>
        /// An action to call on reject.
        /// </summary>
        /// <param name="rejectAction">The action to call.</param>
        public abstract Future<T> Fail(Action1<Exception> rejectAction);

        /// <summary>
        /// A function that returns a new future to call on reject.
        /// </summary>
        /// <param name="rejectFunction"></param>
        public abstract Future<T> Fail(Function1<Exception, Future<T>> rejectFunction);

        /// <summary>
        /// Wait for the promise to resolve then return the result or exception.
        /// </summary>
        /// <returns>The result.</returns>
        public T WaitForResult()
        {
            // A timeout of -1 means wait with no time limit.
            return WaitForResult(-1);
        }

        /// <summary>
        /// Wait for the promise to resolve then return the result or exception.
        /// </summary>
        /// <returns>The result.</returns>
        public T WaitForResult(int millisecondsTimeout)
        {
            return DoWaitForResult(millisecondsTimeout);
        }

        /// <summary>
        /// Waits for the promise to be complete.
        /// </summary>
        public void WaitForPromise()
        {
            WaitForPromise(-1);
        }

        /// <summary>
        /// Waits for the promise to be complete.
        /// </summary>
        public void WaitForPromise(int millisecondsTimeout)
        {
            // Each wait gets its own condition, so concurrent waiters do not wake each other.
            DoWait(new ManagedCondition(), millisecondsTimeout);
        }

        private T DoWaitForResult(int millisecondsTimeout)
        {
            WaitForPromise(millisecondsTimeout);
            // A rejected future rethrows its stored exception on the waiting thread.
            if (Exception != null) { throw Exception; }
            return Result;
        }

        private void DoWait(ManagedCondition condition, int millisecondsTimeout)
        {
            // The callbacks are registered before the state is checked. This way a resolve that
            // lands between the two steps still pulses, and the pulse takes the lock so it cannot
            // fire before Halt starts waiting.
            Then(o => 
            {
                lock (condition)
                {
                    condition.Pulse();
                }
            }, ex =>
            {
                lock (condition)
                {
                    condition.Pulse();
                }
            });
            lock (condition)
            {
                // If the future has already settled, this returns immediately without halting.
                if (this.State == FutureState.Pending)
                {
                    if (millisecondsTimeout == -1)
                    {
                        condition.Halt();
                    }
                    else
                    {
                        if (!condition.Halt(millisecondsTimeout))
                        {
                            // On timeout, the callbacks stay registered and will pulse a condition
                            // nobody is waiting on.
                            throw new Exception("Operation timed out.");
                        }
                    }
                }
            }
        }
    }
}
