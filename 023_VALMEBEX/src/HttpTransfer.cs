using System;
using System.IO;
using System.Net;
using System.Runtime.InteropServices;
using System.Security;
using System.Threading;

namespace VALMEBEX {
	/// <summary>
	/// Used to send request via HTTP (Web).
	/// </summary>
	[ComVisible(true)]
	public abstract class HttpTransfer {
		#region Events

		private static SingleAction<HttpSendStartArgs> m_onSendStart;
		/// <summary>
		/// Occurs before a request is sent.
		/// </summary>
		public static event SingleAction<HttpSendStartArgs> OnSendStart
		{
			add { 
				// Lock-free add: if another thread changed the field between the read and the
				// exchange, CompareExchange returns that newer list and the loop retries, so no
				// concurrent subscription is lost.
				SingleAction<HttpSendStartArgs> x, y = m_onSendStart;
				do {
					x = y;
					SingleAction<HttpSendStartArgs> n = (SingleAction<HttpSendStartArgs>)Delegate.Combine(x, value);
					y = Interlocked.CompareExchange(ref m_onSendStart, n, x);
				} while ((object)y != (object)x);
			}
			remove { 
				SingleAction<HttpSendStartArgs> x, y = m_onSendStart;
				do {
					x = y;
					SingleAction<HttpSendStartArgs> n = (SingleAction<HttpSendStartArgs>)Delegate.Remove(x, value);
					y = Interlocked.CompareExchange(ref m_onSendStart, n, x);
				} while ((object)y != (object)x);
			}
		}
		private static SingleAction<HttpSendFinishArgs> m_onSendFinish;
		/// <summary>
		/// Occurs after a response has been received.
		/// </summary>
		public static event SingleAction<HttpSendFinishArgs> OnSendFinish
		{
			add { 
				SingleAction<HttpSendFinishArgs> x, y = m_onSendFinish;
				do {
					x = y;
					SingleAction<HttpSendFinishArgs> n = (SingleAction<HttpSendFinishArgs>)Delegate.Combine(x, value);
					y = Interlocked.CompareExchange(ref m_onSendFinish, n, x);
				} while ((object)y != (object)x);
			}
			remove { 
				SingleAction<HttpSendFinishArgs> x, y = m_onSendFinish;
				do {
					x = y;
					SingleAction<HttpSendFinishArgs> n = (SingleAction<HttpSendFinishArgs>)Delegate.Remove(x, value);
					y = Interlocked.CompareExchange(ref m_onSendFinish, n, x);
				} while ((object)y != (object)x);
			}
		}

		#region Raising

		/// <summary>
		/// Raises the <see cref="OnSendStart"/> event.
		/// </summary>
		/// <param name="requestArgs">The request.</param>
		private void RaiseOnSendStart(HttpRequestArgs requestArgs) {
			// Copy to a local so a concurrent unsubscribe cannot turn the field null between the
			// check and the call.
			var onSendStart = m_onSendStart;
			if (onSendStart != null) {
				var args = new HttpSendStartArgs();
				args.Sender = requestArgs.Sender;
				args.RequestBinaryContent = requestArgs.BinaryContent;
				args.RequestTextContent = requestArgs.TextContent;
				onSendStart(args);
			}
		}
		/// <summary>
		/// Raises the <see cref="OnSendFinish"/> event.
		/// </summary>
		/// <param name="responseArgs">The response.</param>
		private void RaiseOnSendFinish(HttpResponseArgs responseArgs) {
			var onSendFinish = m_onSendFinish;
			if (onSendFinish != null) {
				var args = new HttpSendFinishArgs();
				args.Sender = responseArgs.RequestArgs.Sender;
				args.RequestBinaryContent = responseArgs.RequestArgs.BinaryContent;
				args.RequestTextContent = responseArgs.RequestArgs.TextContent;
				args.ResponseBinaryContent = responseArgs.BinaryContent;
				args.ResponseTextContent = responseArgs.TextContent;
				args.ResponseHeaders = responseArgs.Headers;
				onSendFinish(args);
			}
		}
		#endregion

		#endregion

		#region Send

		/// <summary>
		/// Sends the text from the client to the server.
		/// </summary>
		/// <param name="requestArgs"></param>
		/// <returns>
		/// The text from the server.
		/// </returns>
		public HttpResponseArgs Send(HttpRequestArgs requestArgs) {
			// OnSendStart fires before the transport runs, even if the send later fails.
			StartRequest(requestArgs);
			HttpResponseArgs responseArgs;
			// Failures are never thrown from here; they come back in the response's Exception, and
			// FinishRequest still runs so OnSendFinish fires for failed requests too.
			try {
				// Binary content wins whenever it is non-null, even if text content is also set.
				if (requestArgs.BinaryContent != null)
					responseArgs = SendBinary(requestArgs);
				else
					responseArgs = SendText(requestArgs);
			}
			catch (Exception ex) {
				var responseArgs2 = new HttpResponseArgs(requestArgs);
				responseArgs2.Exception = ex;
				responseArgs = responseArgs2;
			}
			FinishRequest(responseArgs);
			return responseArgs;
		}
		/// <summary>
		/// Sends a request asynchronously and returns the response via the callback method.
		/// </summary>
		/// <param name="requestArgs"></param>
		/// <param name="callback"></param>
		public void SendAsync(HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback) {
			StartRequest(requestArgs);
			// The subclass only ever sees SendAsyncCallback, so the caller's callback travels with
			// the request args and is read back there.
			requestArgs.SetDynamicValue(HttpTransferCallbackKey, callback);
			try {
				if (requestArgs.BinaryContent != null)
					SendBinaryAsync(requestArgs, SendAsyncCallback);
				else
					SendTextAsync(requestArgs, SendAsyncCallback);
			}
			catch (Exception ex) {
				// A failure raised synchronously by the subclass reaches the caller through the
				// same callback instead of being thrown.
				var responseArgs = new HttpResponseArgs(requestArgs);
				responseArgs.Exception = ex;
				callback(responseArgs);
			}
		}
		/// <summary>
		/// Called when an asynchronous request has finished.
		/// </summary>
		/// <param name="responseArgs"></param>
		private void SendAsyncCallback(HttpResponseArgs responseArgs) {
			var callback = (SingleAction<HttpResponseArgs>)responseArgs.RequestArgs.GetDynamicValue(HttpTransferCallbackKey);
			// The key is cleared once the request completes, so the request args stop holding the
			// caller's callback.
			responseArgs.RequestArgs.UnsetDynamicValue(HttpTransferCallbackKey);
			// Finishing runs before the caller's callback, so the callback sees the rewritten
			// exception.
			FinishRequest(responseArgs);
			callback(responseArgs);
		}

		#region Sending

		public abstract HttpResponseArgs SendBinary(HttpRequestArgs requestArgs);
		public abstract HttpResponseArgs SendText(HttpRequestArgs requestArgs);
		public abstract void SendBinaryAsync(HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback);
		public abstract void SendTextAsync(HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback);

		#endregion

		#region Request

		/// <summary>
		/// Start the request. This should be called after the message body has been added.
		/// </summary>
		/// <param name="requestArgs"></param>
		private void StartRequest(HttpRequestArgs requestArgs) {
			RaiseOnSendStart(requestArgs);
		}
		/// <summary>
		/// Finishes the request.
		/// </summary>
		/// <param name="responseArgs"></param>
		private void FinishRequest(HttpResponseArgs responseArgs) {
			if (responseArgs.Exception != null) {
				var webex = responseArgs.Exception as WebException;
				if (webex != null) {
					try {
						// Try to get a more detailed exception message.
						// Eg: "The remote server returned an error: (500) Internal Server Error."
						if (webex.Response != null) {
							using (var responseStream = webex.Response.GetResponseStream()) {
								using (var responseReader = new StreamReader(responseStream)) {
									var responseText = responseReader.ReadToEnd();
									if (!string.IsNullOrEmpty(responseText))
										responseArgs.Exception = new WebException(responseText, webex, webex.Status, webex.Response);
								}
							}
						}
					}
					catch (Exception) {
						// Ignore errors
					}
				}
				else {
					var secex = responseArgs.Exception as SecurityException;
					if (secex != null) {
						// Make certain that the security exception is a tad more helpful than usual
						try {
							responseArgs.Exception = new Exception(string.Format("Security error (possible cross-domain restrictions). {0}", secex.Message), secex);
						}
						catch (Exception) {
							// Ignore errors
							responseArgs.Exception = secex;
						}
					}
				}
			}
			RaiseOnSendFinish(responseArgs);
		}

		#endregion
		#endregion

		#region Shutdown

		public abstract void Shutdown();

		#endregion

		#region Public methods

		/// <summary>
		/// Appends a query string parameter with an empty value.
		/// </summary>
		/// <param name="url">The URL to append to.</param>
		/// <param name="key"></param>
		/// <returns>The URL with the parameter appended.</returns>
		public static string AddQueryToUrl(string url, string key) {
			return AddQueryToUrl(url, key, null);
		}
		/// <summary>
		/// Appends a query string parameter.
		/// </summary>
		/// <param name="url">The URL to append to.</param>
		/// <param name="key"></param>
		/// <param name="value"></param>
		/// <returns>The URL with the escaped parameter appended.</returns>
		public static string AddQueryToUrl(string url, string key, string value) {
			// An empty or null key leaves the URL unchanged.
			if (string.IsNullOrEmpty(key))
				return url;
			if (value == null)
				value = string.Empty;

			key   = Uri.EscapeDataString(key);
			value = Uri.EscapeDataString(value);
			return url + (((url.IndexOf("?", StringComparison.OrdinalIgnoreCase)) == -1) ? "?" : "&") + key + "=" + value;
		}

		/// <summary>
		/// Backing field for <see cref="WildcardCharacters"/>.
		/// </summary>
		private static string _WildcardCharacters = "abcdefghijklmnopqrstuvwxyz";
		/// <summary>
		/// Gets or sets the characters which can be used as wildcard characters by <see cref="GetRandomWildcardCharacter"/> and <see cref="ReplaceWildcards"/>. (Default: "abcdefghijklmnopqrstuvwxyz")
		/// </summary>
		public static string WildcardCharacters
		{
			get {
				return _WildcardCharacters;
			}
			set {
				_WildcardCharacters = value;
			}
		}
		/// <summary>
		/// Gets a random character from <see cref="WildcardCharacters"/>.
		/// </summary>
		/// <returns></returns>
		public static string GetRandomWildcardCharacter() {
			var chars = WildcardCharacters;
			var randomizer = new Randomizer();
			var pos = randomizer.Next(chars.Length);
			return chars.Substring(pos, 1);
		}
		/// <summary>
		/// Replaces all instances of "*" with a random character. See <see cref="WildcardCharacters"/>.
		/// </summary>
		/// <param name="url"></param>
		/// <returns></returns>
		public static string ReplaceWildcards(string url) {
			// One character is drawn per call, and every "*" gets that same character, so "*.x.*"
			// may become "q.x.q" but never "q.x.r".
			return url.Replace("*", GetRandomWildcardCharacter());
		}
		#endregion

		protected HttpTransfer() {
		}

		/// <summary>
		/// This is the dynamic-value key under which SendAsync keeps the caller's callback.
		/// </summary>
		private string HttpTransferCallbackKey = "fm.httpTransfer.callback";
	}
}
