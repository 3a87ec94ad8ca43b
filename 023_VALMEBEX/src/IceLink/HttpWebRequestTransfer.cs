/*
 * Sends HTTP requests through HttpWebRequest, either synchronously or with Begin/End callbacks,
 * and turns each reply into HttpResponseArgs. CreateRequest builds the request from the arguments,
 * the send path writes any binary body, and ProcessResponse reads the status, the headers and a
 * possibly compressed body. Text sends first encode TextContent as UTF-8 into BinaryContent and
 * then follow the binary path. The asynchronous path shares one HttpWebRequestTransferState
 * between the timeout timer and the End callbacks. Those callbacks report only when the timer's
 * Stop returns true, while Timeout reports on its own.
 */
using System;
using System.IO;
using System.IO.Compression;
using System.Net;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The default <see cref="HttpTransfer" />, built on <see cref="HttpWebRequest" />.
	/// </summary>
	[ComVisible(true)]
	public class HttpWebRequestTransfer : HttpTransfer
	{
		public override HttpResponseArgs SendBinary(HttpRequestArgs requestArgs)
		{
			// The body is written before the response is requested, and this write is outside the
			// try below. A failure while writing therefore reaches the caller as a thrown
			// exception, not as a response.
			var request = CreateRequest(requestArgs);
			request.Timeout = requestArgs.Timeout;
			if (requestArgs.BinaryContent != null)
			{
				using (var requestStream = request.GetRequestStream())
				{
					requestStream.Write(requestArgs.BinaryContent, 0, requestArgs.BinaryContent.Length);
				}
			}
			try
			{
				using (var response = (HttpWebResponse)request.GetResponse())
				{
					return ProcessResponse(response, requestArgs);
				}
			}
			catch (WebException ex)
			{
				// Protocol errors (404, 500, ...) carry a response and are returned as one.
				var response = ex.Response as HttpWebResponse;
				if (response == null)
				{
					// Failures that carry no response, such as a refused connection or a timeout,
					// are rethrown with their original stack.
					throw;
				}
				return ProcessResponse(response, requestArgs);
			}
		}

		public override HttpResponseArgs SendText(HttpRequestArgs requestArgs)
		{
			// SetTextContent overwrites BinaryContent on the shared requestArgs, so after a text
			// send the arguments hold the encoded body.
			SetTextContent(requestArgs);
			return SendBinary(requestArgs);
		}

		public override void SendBinaryAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback)
		{
			var state = new HttpWebRequestTransferState(CreateRequest(requestArgs), requestArgs, callback);
			// The timer starts before any network call, so its period covers writing the body as
			// well as waiting for the response.
			state.Timer = new TimeoutTimer(Timeout, state);
			state.Timer.Start(requestArgs.Timeout);
			// With no body there is no request stream to fetch, so the exchange goes straight to
			// the response.
			if (requestArgs.BinaryContent == null)
			{
				state.Request.BeginGetResponse(EndGetResponse, state);
			}
			else
			{
				state.Request.BeginGetRequestStream(EndGetRequestStream, state);
			}
		}

		public override void SendTextAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback)
		{
			SetTextContent(requestArgs);
			SendBinaryAsync(requestArgs, callback);
		}

		public override void Shutdown()
		{
		}

		private static void SetTextContent(HttpRequestArgs requestArgs)
		{
			if (requestArgs.TextContent != null)
			{
				// When TextContent is null, BinaryContent is left as it was, so a binary body can
				// still be sent through the text methods.
				requestArgs.BinaryContent = Encoding.UTF8.GetBytes(requestArgs.TextContent);
			}
		}

		// One timer covers the whole exchange; whichever of timeout and completion comes first
		// stops it and calls back, the other finds it stopped and does nothing.
		private void Timeout(object s)
		{
			var state = (HttpWebRequestTransferState)s;
			try
			{
				// Errors from Abort are swallowed so that the timed-out result below is still
				// delivered to the caller.
				state.Request.Abort();
			}
			catch (Exception)
			{
			}
			state.Callback(new HttpResponseArgs(state.RequestArgs) { Exception = new Exception("HTTP request timed out.") });
		}

		private void EndGetRequestStream(IAsyncResult result)
		{
			var state = (HttpWebRequestTransferState)result.AsyncState;
			try
			{
				using (var requestStream = state.Request.EndGetRequestStream(result))
				{
					requestStream.Write(state.RequestArgs.BinaryContent, 0, state.RequestArgs.BinaryContent.Length);
				}
				// The response is requested inside the try, so a failure to start it is reported
				// through the same Stop-guarded callback.
				state.Request.BeginGetResponse(EndGetResponse, state);
			}
			catch (Exception ex)
			{
				if (state.Timer.Stop())
				{
					state.Callback(new HttpResponseArgs(state.RequestArgs) { Exception = ex });
				}
			}
		}

		private void EndGetResponse(IAsyncResult result)
		{
			var state = (HttpWebRequestTransferState)result.AsyncState;
			HttpResponseArgs responseArgs;
			try
			{
				using (var response = (HttpWebResponse)state.Request.EndGetResponse(result))
				{
					responseArgs = ProcessResponse(response, state.RequestArgs);
				}
			}
			catch (WebException ex)
			{
				var response = ex.Response as HttpWebResponse;
				// A protocol error such as 404 still carries a response and is processed like a
				// success. Only errors with no response become an Exception result.
				responseArgs = response == null ? new HttpResponseArgs(state.RequestArgs) { Exception = ex } : ProcessResponse(response, state.RequestArgs);
			}
			catch (Exception ex)
			{
				responseArgs = new HttpResponseArgs(state.RequestArgs) { Exception = ex };
			}
			// Stop settles the race with Timeout: the callback runs here only when Stop returns
			// true.
			if (state.Timer.Stop())
			{
				state.Callback(responseArgs);
			}
		}

		private static HttpResponseArgs ProcessResponse(HttpWebResponse response, HttpRequestArgs requestArgs)
		{
			var responseArgs = new HttpResponseArgs(requestArgs);
			responseArgs.StatusCode = (int)response.StatusCode;
			foreach (var key in response.Headers.AllKeys)
			{
				responseArgs.Headers[key] = response.Headers[key];
			}
			using (var output = new MemoryStream())
			{
				var responseStream = response.GetResponseStream();
				// ContentEncoding is matched by substring after lowering its case. Gzip is tested
				// first, so a value naming both encodings is decoded as gzip.
				var encoding = (response.ContentEncoding ?? string.Empty).ToLower();
				if (encoding.Contains("gzip"))
				{
					responseStream = new GZipStream(responseStream, CompressionMode.Decompress);
				}
				else if (encoding.Contains("deflate"))
				{
					responseStream = new DeflateStream(responseStream, CompressionMode.Decompress);
				}
				// Disposing the decompressing wrapper also disposes the response stream beneath
				// it.
				using (responseStream)
				{
					responseStream.CopyTo(output);
				}
				responseArgs.BinaryContent = output.ToArray();
			}
			// The hook sees the raw HttpWebResponse and the decompressed body and may replace
			// Content. Whatever it leaves there is what the result carries.
			if (requestArgs.OnResponseReceived != null)
			{
				var receivedArgs = new HttpResponseReceivedArgs { RequestArgs = requestArgs, Sender = requestArgs.Sender, Response = response, Content = responseArgs.BinaryContent };
				requestArgs.OnResponseReceived(receivedArgs);
				responseArgs.BinaryContent = receivedArgs.Content;
			}
			// Only an exact "application/octet-stream" value skips text decoding. For example,
			// "application/octet-stream; x=1" is still decoded as UTF-8.
			if (responseArgs.BinaryContent != null && responseArgs.Headers["Content-Type"] != "application/octet-stream")
			{
				responseArgs.TextContent = Encoding.UTF8.GetString(responseArgs.BinaryContent);
			}
			return responseArgs;
		}

		private static HttpWebRequest CreateRequest(HttpRequestArgs args)
		{
			var request = (HttpWebRequest)WebRequest.Create(args.Url);
			// A Method value outside these six leaves HttpWebRequest's default method, GET.
			switch (args.Method)
			{
				case HttpMethod.Get: request.Method = "GET"; break;
				case HttpMethod.Head: request.Method = "HEAD"; break;
				case HttpMethod.Post: request.Method = "POST"; break;
				case HttpMethod.Put: request.Method = "PUT"; break;
				case HttpMethod.Patch: request.Method = "PATCH"; break;
				case HttpMethod.Delete: request.Method = "DELETE"; break;
			}
			foreach (var key in args.Headers.AllKeys)
			{
				// These two are request properties; setting them as headers throws.
				if (key == "Content-Type")
				{
					request.ContentType = args.Headers[key];
				}
				else if (key == "Referer")
				{
					request.Referer = args.Headers[key];
				}
				else
				{
					request.Headers[key] = args.Headers[key];
				}
			}
			// Every request asks for gzip or deflate, which ProcessResponse then undoes. This
			// header is added after the caller's headers.
			request.Headers.Add(HttpRequestHeader.AcceptEncoding, "gzip,deflate");
			// Expect100Continue is set on the ServicePoint, which .NET shares among requests to
			// the same host. As a result, bodies are sent without waiting for a 100 Continue.
			request.ServicePoint.Expect100Continue = false;
			if (args.BinaryContent != null)
			{
				request.ContentLength = args.BinaryContent.LongLength;
			}
			else if (args.Method == HttpMethod.Post)
			{
				request.ContentLength = 0;
			}
			// The hook runs last, so it sees the fully built request and can change it before
			// anything is sent.
			if (args.OnRequestCreated != null)
			{
				args.OnRequestCreated(new HttpRequestCreatedArgs { RequestArgs = args, Sender = args.Sender, Request = request });
			}
			return request;
		}
	}
}
