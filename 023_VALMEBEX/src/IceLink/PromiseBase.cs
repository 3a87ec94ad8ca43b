using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{

	/// <summary>
	/// Represents a promise that provides rich callbacks at a later point in time.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class PromiseBase<T> : Future<T>, IPromise where T : class
	{
		#region Id

		/// <summary>
		/// A GUID with the dashes removed gives a 32-character hex id.
		/// </summary>
		private string _Id = System.Guid.NewGuid().ToString().Replace("-", "");
		/// <summary>
		/// The unique identifier for the promise.
		/// </summary>
		public string Id
		{
			get
			{
				return _Id;
			}
		}

		#endregion

		object _StateLock = new object();

		/// <summary>
		/// These lists are parallel: index i of each promise list pairs with index i of the
		/// matching callback list.
		/// </summary>
		private List<IPromise> _PendingPromisesToResolve = new List<IPromise>();
		private List<IPromise> _PendingPromisesToReject = new List<IPromise>();
		private List<Action1<T>> _PendingResolves = new List<Action1<T>>();
		private List<Action1<Exception>> _PendingRejects = new List<Action1<Exception>>();

		#region Constructor/Destructor

		/// <summary>
		/// Constructs an instance.
		/// </summary>
		public PromiseBase()
		{
			State = FutureState.Pending;
		}

		#endregion

		#region PromiseBase

		/// <summary>
		/// Resolves the promise.
		/// </summary>
		/// <param name="result">The promise's result.</param>
		/// <returns>True if the promise resolution was successful.</returns>
		public bool Resolve(T result)
		{
			// Lock and look for stolen state.
			lock (_StateLock)
			{
				// Check status.
				if (State != FutureState.Pending)
				{
					// Only the first Resolve or Reject takes effect; later calls return false.
					return false;
				}

				// Assign and update status.
				Result = result;
				// State changes under the lock, but callbacks are raised outside it, so a callback
				// can call back into this promise without deadlocking.
				State = FutureState.Resolved;
			}

			// Raise callbacks.
			RaiseResolves(result);

			// Return success.
			return true;
		}

		/// <summary>
		/// Rejects the promise.
		/// </summary>
		/// <param name="exception">The promise's exception.</param>
		/// <returns>True if the promise rejection was successful.</returns>
		public bool Reject(Exception exception)
		{
			// Lock and look for stolen state.
			lock (_StateLock)
			{
				// Check status.
				if (State != FutureState.Pending)
				{
					return false;
				}

				// Assign and update state.
				Exception = exception;
				State = FutureState.Rejected;
			}

			// Raise callbacks.
			RaiseRejects(exception);

			// Return success.
			return true;
		}

		/// <summary>
		/// Returns a promise already resolved with the specified result.
		/// </summary>
		/// <param name="result">The promise's result.</param>
		/// <returns>A promise.</returns>
		public static Future<R> ResolveNow<R>(R result) where R : class
		{
			var promise = new Promise<R>();
			promise.Resolve(result);
			return promise;
		}

		/// <summary>
		/// Returns a promise already rejected with the specified exception.
		/// </summary>
		/// <param name="ex">The promise's exception.</param>
		/// <returns>A promise.</returns>
		public static Future<R> RejectNow<R>(Exception ex) where R : class
		{
			var promise = new Promise<R>();
			promise.Reject(ex);
			return promise;
		}

		/// <summary>
		/// Asynchronously resolves the promise.
		/// </summary>
		/// <param name="result">The promise's result.</param>
		/// <returns>A promise.</returns>
		public Future<object> ResolveAsync(T result)
		{
			var promise = new Promise<object>();
			DoResolveAsync(promise, result);
			return promise;
		}

		private void DoResolveAsync(Promise<object> promise, T result)
		{
			ManagedThread.Dispatch(
				() => // Dispatch callback.
				{
					// Try to resolve.
					if (Resolve(result))
					{
						promise.Resolve(null);
					}

						// Promise must have been resolved/rejected while dispatch was pending.
					else
					{
						promise.Reject(new Exception("Promise was already fulfilled."));
					}
				}
			);
		}

		/// <summary>
		/// Asynchronously rejects the promise.
		/// </summary>
		/// <param name="exception">The promise's exception.</param>
		/// <returns>A promise.</returns>
		public Future<object> RejectAsync(Exception exception)
		{
			var promise = new Promise<object>();
			DoRejectAsync(promise, exception);
			return promise;
		}

		private void DoRejectAsync(Promise<object> promise, Exception exception)
		{
			ManagedThread.Dispatch(
				() => // Dispatch callback.
				{
					// Try to reject.
					if (Reject(exception))
					{
						promise.Resolve(null);
					}

						// Promise must have been resolved/rejected while dispatch was pending.
					else
					{
						promise.Reject(new Exception("Promise was already fulfilled."));
					}
				}
			);
		}

		/// <summary>
		/// Returns a promise that resolves when all promises have resolved.
		/// </summary>
		/// <param name="promises">The promises to wait on.</param>
		/// <returns>A promise.</returns>
		public static Future<R> All<R>(Future<R>[] promises) where R : class
		{
			var promise = new Promise<R>();

			// Null or empty input resolves at once with null.
			if (promises == null || promises.Length == 0)
			{
				promise.Resolve(null);
			}
			else
			{
				var counter = new AtomicInteger(promises.Length);
				promise.DoAll<R>(promises, counter);
			}

			return promise;
		}

		protected void DoAll<R>(Future<R>[] promises, AtomicInteger counter) where R : class
		{
			foreach (Future<R> promise in promises)
			{
				promise.Then(
					(R result) => // Resolver callback.
					{
						// Only the last of the promises to resolve completes the combined promise,
						// and always with null, not with any of the results.
						if (counter.Decrement() == 0)
						{
							Resolve(null);
						}
					},
					(Exception ex) => // Rejector callback.
					{
						// The first rejection wins; later rejections and resolutions are ignored
						// because the state is no longer pending.
						Reject(ex);
					}
				);
			}
		}

		/// <summary>
		/// Returns a promise already resolved.
		/// </summary>
		/// <returns>A promise.</returns>
		public static Future<object> ResolveNow()
		{
			return ResolveNow<object>(null);
		}

		/// <summary>
		/// Returns a promise already rejected with the specified exception.
		/// </summary>
		/// <param name="ex">The promise's exception.</param>
		/// <returns>A promise.</returns>
		public static Future<object> RejectNow(Exception ex)
		{
			return RejectNow<object>(ex);
		}

		/// <summary>
		/// Wraps a callback function that returns a promise into a well-behaved promise.
		/// </summary>
		/// <param name="callback">A callback function that returns a promise.</param>
		/// <returns>A promise.</returns>
		public static Future<R> WrapPromise<R>(Function0<Future<R>> callback) where R : class
		{
			try
			{
				if (callback == null)
				{
					throw new Exception("callback cannot be null.");
				}
				// Exceptions thrown synchronously by the callback become a rejected promise; the
				// promise the callback returns is passed back unchanged.
				return callback();
			}
			catch (Exception ex)
			{
				return RejectNow<R>(ex);
			}
		}

		#endregion

		#region Helpers

		/// <summary>
		/// Either queues the callbacks while pending or runs them now. The state check after the
		/// lock is safe because a promise never returns to Pending.
		/// </summary>
		protected void Process(IPromise promise, Action1<T> resolve, Action1<Exception> reject)
		{
			// Lock and look for stolen state.
			lock (_StateLock)
			{
				// Add to pending callbacks.
				if (State == FutureState.Pending)
				{
					AddResolve(promise, resolve);
					AddReject(promise, reject);
					return;
				}
			}

			// Raising events as a promise callback must result in a resolution or rejection.
			if (State == FutureState.Resolved)
			{
				RaiseResolve(resolve, Result, promise);
			}
			else if (State == FutureState.Rejected)
			{
				RaiseReject(reject, Exception, promise);
			}
		}

		private void AddResolve(IPromise promise, Action1<T> resolve)
		{
			// The lists start non-null; these checks only rebuild them if they have been set to
			// null.
			if (_PendingPromisesToResolve == null)
			{
				_PendingPromisesToResolve = new List<IPromise>();
			}
			if (_PendingResolves == null)
			{
				_PendingResolves = new List<Action1<T>>();
			}

			_PendingPromisesToResolve.Add(promise);
			_PendingResolves.Add(resolve);
		}

		private void AddReject(IPromise promise, Action1<Exception> reject)
		{
			if (_PendingPromisesToReject == null)
			{
				_PendingPromisesToReject = new List<IPromise>();
			}
			if (_PendingRejects == null)
			{
				_PendingRejects = new List<Action1<Exception>>();
			}

			_PendingPromisesToReject.Add(promise);
			_PendingRejects.Add(reject);
		}

		private void RaiseResolves(T result)
		{
			if (_PendingResolves != null)
			{
				// No lock needed because state cannot be stolen here.
				for (int i = 0; i < _PendingResolves.Count; i++)
				{
					RaiseResolve(_PendingResolves[i], result, _PendingPromisesToResolve[i]);
				}
			}
			// Clears the lists after raising so that the callbacks and promises they hold are
			// released.
			Reset();
		}

		private void RaiseRejects(Exception exception)
		{
			if (_PendingRejects != null)
			{
				// No lock needed because state cannot be stolen here.
				for (int i = 0; i < _PendingRejects.Count; i++)
				{
					RaiseReject(_PendingRejects[i], exception, _PendingPromisesToReject[i]);
				}
			}
			Reset();
		}

		private void RaiseResolve(Action1<T> callback, T result, IPromise promise)
		{
			try
			{
				callback(result);
			}
			catch (Exception ex)
			{
				// A throwing callback rejects its downstream promise, so the chain does not hang.
				Log.Error("Could not resolve promise. Promise resolution callback threw an unhandled exception.", ex);
				promise.Reject(ex);
			}
		}

		private void RaiseReject(Action1<Exception> callback, Exception exception, IPromise promise)
		{
			try
			{
				callback(exception);
			}
			catch (Exception ex)
			{
				Log.Error("Could not reject promise. Promise rejection callback threw an unhandled exception.", ex);
				promise.Reject(ex);
			}
		}

		private void Reset()
		{
			// No lock needed because state cannot be stolen here.
			_PendingPromisesToResolve.Clear();
			_PendingPromisesToReject.Clear();
			_PendingResolves.Clear();
			_PendingRejects.Clear();
		}

		#endregion

	}

}
