using System;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Represents a promise that provides rich callbacks at a later point in time.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Promise<T> : PromiseBase<T> where T : class
	{

		/// <summary>
		/// Creates a promise.
		/// </summary>
		public Promise()
			: base()
		{

		}

		/// <summary>
		/// Creates a promise.
		/// </summary>
		/// <param name="callback">A promise generator callback.</param>
		public Promise(Action2<Action1<T>, Action1<Exception>> callback)
		{
			// The generator runs at once, inside the constructor. If it throws, the exception
			// escapes the constructor and the promise is not rejected.
			callback(
				(T result) =>   // Resolve callback.
				{
					Resolve(result);
				},
				(Exception exception) =>   // Reject callback.
				{
					Reject(exception);
				}
			);
		}

		/// <summary>
		/// Register callback functions that will be called when the promise has been resolved.
		/// </summary>
		/// <param name="resolveAction">A callback function that is called when the promise is resolved.</param>
		/// <returns>Itself.</returns>
		public override Future<T> Then(Action1<T> resolveAction)
		{
			return Then(resolveAction, null);
		}

		/// <summary>
		/// Register callback functions that will be called when the promise has been resolved.
		/// </summary>
		/// <param name="resolveAction">A callback function that is called when the promise is resolved.</param>
		/// <param name="rejectAction">A callback function that is called when the promise is rejected.</param>
		/// <returns>Itself.</returns>
		public override Future<T> Then(Action1<T> resolveAction, Action1<Exception> rejectAction)
		{
			// Returns a new promise, not this one, so later callbacks run after this stage's
			// callbacks have run.
			return DoThen(resolveAction, rejectAction, new Promise<T>());
		}

		private Future<T> DoThen(Action1<T> resolveAction, Action1<Exception> rejectAction, Promise<T> promise)
		{
			Process(promise,
				(T result) => // Resolver callback.
				{
					// The user callback runs first. If it throws, RaiseResolve rejects the
					// downstream promise, and the Resolve below is skipped.
					if (resolveAction != null)
					{
						resolveAction(result);
					}
					promise.Resolve(result);
				},
				(Exception exception) => // Rejector callback.
				{
					if (rejectAction != null)
					{
						rejectAction(exception);
					}
					promise.Reject(exception);
				}
			);
			return promise;
		}

		/// <summary>
		/// Register a callback function that will produce a new promise which is chained to the original promise.
		/// </summary>
		/// <param name="resolveFunction">>A callback function that is called when the promise is resolved. This callback may return a seperate promise which is chained to the original promise.</param>
		/// <returns>A chained promise.</returns>
		public override Future<R> Then<R>(Function1<T, Future<R>> resolveFunction)
		{
			return this.Then<R>(resolveFunction, null);
		}

		/// <summary>
		/// Register a callback function that will produce a new promise which is chained to the original promise.
		/// </summary>
		/// <param name="resolveFunction">>A callback function that is called when the promise is resolved. This callback may return a seperate promise which is chained to the original promise.</param>
		/// <param name="rejectAction">A callback function that is called when the promise is rejected.</param>
		/// <returns>A chained promise.</returns>
		public override Future<R> Then<R>(Function1<T, Future<R>> resolveFunction, Action1<Exception> rejectAction)
		{
			if (resolveFunction == null)
			{
				throw new Exception("Resolve function may not be null.");
			}
			// The downstream promise takes the type of the function's result, R, not T.
			return this.DoThen(resolveFunction, rejectAction, new Promise<R>());
		}

		private Future<R> DoThen<R>(Function1<T, Future<R>> resolveFunction, Action1<Exception> rejectAction, Promise<R> promise) where R : class
		{
			Process(promise,
				(T result) => // Resolver callback.
				{
					// The downstream promise settles with the result of the returned future, not
					// with this promise's result.
					Future<R> chainedPromise = resolveFunction(result);
					if (chainedPromise == null)
					{
						// A null return is only logged, so the downstream promise stays pending
						// forever.
						Log.Error("Resolve function may not return null.");
						return;
					}
					chainedPromise.Then(
						(R chainedResult) => // Chained resolver callback.
						{
							promise.Resolve(chainedResult);
						},
						(Exception exception) => // Chained rejector callback.
						{
							promise.Reject(exception);
						}
					);
				},
				(Exception exception) => // Rejector callback.
				{
					// Rejection skips resolveFunction and passes on to the downstream promise
					// after the optional handler.
					if (rejectAction != null)
					{
						rejectAction(exception);
					}
					promise.Reject(exception);
				}
			);
			return promise;
		}

		/// <summary>
		/// Register a callback function to provide a synchronous exception handler.
		/// </summary>
		/// <param name="rejectAction">A callback function that is called when the promise is rejected.</param>
		/// <returns>A promise (same as resolved).</returns>
		public override Future<T> Fail(Action1<Exception> rejectAction)
		{
			return DoFail(rejectAction, new Promise<T>());
		}

		/// <summary>
		/// Register a callback function to provide an asynchronous exception handler that will produce a new promise which is chained to the original promise.
		/// </summary>
		/// <param name="rejectFunction">A callback function that is called when the promise is rejected. This callback may return a seperate promise which is chained to the original promise.</param>
		/// <returns>A chained promise.</returns>
		public override Future<T> Fail(Function1<Exception, Future<T>> rejectFunction)
		{
			return DoFail(rejectFunction, new Promise<T>());
		}

		private Future<T> DoFail(Action1<Exception> rejectAction, Promise<T> promise)
		{
			// A resolved result passes straight through; only rejections reach the handler.
			Process(promise,
				(T result) => // Resolver callback.
				{
					// Don't do work for a simple catch.
					promise.Resolve(result);
				},
				(Exception exception) => // Rejector callback.
				{
					if (rejectAction != null)
					{
						rejectAction(exception);
					}
					// The handler only observes the error; the downstream promise is still
					// rejected afterwards.
					promise.Reject(exception);
				}
			);
			return promise;
		}

		private Future<T> DoFail(Function1<Exception, Future<T>> rejectFunction, Promise<T> promise)
		{
			Process(promise,
				(T result) => // Resolver callback.
				{
					promise.Resolve(result);
				},
				(Exception exception) => // Rejector callback.
				{
					// The returned future can recover from the error: if it resolves, the
					// downstream promise resolves too.
					Future<T> chainedPromise = rejectFunction(exception);
					if (chainedPromise == null)
					{
						// As in Then, a null return leaves the downstream promise pending forever.
						Log.Error("Reject function may be return null.");
						return;
					}
					chainedPromise.Then(
						(T chainedResult) => // Chained resolver callback.
						{
							promise.Resolve(chainedResult);
						},
						(Exception innerException) => // Chained rejector callback.
						{
							promise.Reject(innerException);
						}
					);
				}
			);
			return promise;
		}

		/// <summary>
		/// Wraps a callback function and fulfills a promise if it returns.
		/// </summary>
		/// <param name="callbackFunction">The callback function.</param>
		/// <returns>A promise.</returns>
		public static Future<R> Wrap<R>(Function0<R> callbackFunction) where R : class
		{
			var promise = new Promise<R>();
			try
			{
				// A null function resolves with null and is not treated as an error.
				if (callbackFunction == null)
				{
					promise.Resolve(null);
				}
				else
				{
					// Runs on the caller's thread, so the returned promise is already settled.
					promise.Resolve(callbackFunction());
				}
			}
			catch (Exception ex)
			{
				promise.Reject(ex);
			}
			return promise;
		}

		/// <summary>
		/// Wraps a callback function and fulfills a promise if it returns.
		/// </summary>
		/// <param name="callbackAction">The callback function.</param>
		/// <returns>A promise.</returns>
		public static Future<object> Wrap(Action0 callbackAction)
		{
			var promise = new Promise<object>();
			try
			{
				if (callbackAction != null)
				{
					callbackAction();
				}
				promise.Resolve(null);
			}
			catch (Exception ex)
			{
				promise.Reject(ex);
			}
			return promise;
		}

		/// <summary>
		/// Asynchronously wraps a callback function and fulfills a promise if it returns.
		/// </summary>
		/// <param name="callbackFunction">The callback function.</param>
		/// <returns>A promise.</returns>
		public static Future<R> WrapAsync<R>(Function0<R> callbackFunction) where R : class
		{
			return DoWrapAsync<R>(new Promise<R>(), callbackFunction);
		}

		private static Future<R> DoWrapAsync<R>(Promise<R> promise, Function0<R> callbackFunction) where R : class
		{
			// The callback runs on a dispatched thread, so the promise is usually still pending
			// when it is returned.
			ManagedThread.Dispatch(
				() =>
				{
					try
					{
						if (callbackFunction == null)
						{
							promise.Resolve(null);
						}
						else
						{
							promise.Resolve(callbackFunction());
						}
					}
					catch (Exception ex)
					{
						promise.Reject(ex);
					}
				}
			);

			return promise;
		}

		/// <summary>
		/// Asynchronously wraps a callback function and fulfills a promise if it returns.
		/// </summary>
		/// <param name="callbackAction">The callback function.</param>
		/// <returns>A promise.</returns>
		public static Future<object> WrapAsync(Action0 callbackAction)
		{
			return DoWrapAsync(new Promise<object>(), callbackAction);
		}

		private static Future<object> DoWrapAsync(Promise<object> promise, Action0 callbackAction)
		{
			ManagedThread.Dispatch(
				() =>
				{
					try
					{
						if (callbackAction != null)
						{
							callbackAction();
						}
						promise.Resolve(null);
					}
					catch (Exception ex)
					{
						promise.Reject(ex);
					}
				}
			);

			return promise;
		}

	}

}
