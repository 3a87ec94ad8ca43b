/*
 * Base class for HTTP transports. Subclasses supply the actual binary and text sends, both
 * blocking and callback-based. Send and SendAsync pick the binary path when BinaryContent is set
 * and the text path otherwise. Around that they raise the static OnSendStart event before sending
 * and OnSendFinish after. FinishRequest first rewrites a WebException or SecurityException so its
 * message carries more detail. Static helpers also append query parameters to URLs and replace "*"
 * wildcards with a random character.
 */
using System;
using System.Runtime.InteropServices;
using System.IO;
using System.Net;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An HTTP transfer.
    /// </summary>
    [ComVisibleAttribute(true)]
    public abstract class HttpTransfer
    {
        /// <summary>
        /// Fires when a transfer is sending.
        /// </summary>
        public static event Action1<HttpSendStartArgs> OnSendStart;

        /// <summary>
        /// Fires when a transfer finishes.
        /// </summary>
        public static event Action1<HttpSendFinishArgs> OnSendFinish;
        
        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        public HttpResponseArgs Send(HttpRequestArgs requestArgs)
        {
            // Raised outside the try, so an exception from an OnSendStart handler leaves Send
            // instead of becoming the response's Exception.
            StartRequest(requestArgs);
            HttpResponseArgs responseArgs;
            try
            {
                // BinaryContent takes precedence. If both contents are set, TextContent is
                // ignored, and the text path runs even when TextContent is null.
                if (requestArgs.BinaryContent != null)
                {
                    responseArgs = SendBinary(requestArgs);
                }
                else
                {
                    responseArgs = SendText(requestArgs);
                }
            }
            catch (Exception ex)
            {
                // Any exception from the subclass becomes a response carrying that exception, with
                // no content and StatusCode left at 0. Send therefore returns a result instead of
                // throwing.
                responseArgs = new HttpResponseArgs(requestArgs) { Exception = ex };
            }
            // Runs for both success and failure, so OnSendFinish fires once for each completed
            // Send.
            FinishRequest(responseArgs);
            return responseArgs;
        }

        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        public abstract HttpResponseArgs SendBinary(HttpRequestArgs requestArgs);

        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        public abstract HttpResponseArgs SendText(HttpRequestArgs requestArgs);

        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        /// <param name="callback">The callback.</param>
        public void SendAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback)
        {
            StartRequest(requestArgs);
            try
            {
                if (requestArgs.BinaryContent != null)
                {
                    // FinishRequest and the caller's callback run only when the subclass invokes
                    // this completion lambda, on whatever thread it uses.
                    SendBinaryAsync(requestArgs, responseArgs =>
                    {
                        FinishRequest(responseArgs);
                        callback(responseArgs);
                    });
                }
                else
                {
                    SendTextAsync(requestArgs, responseArgs =>
                    {
                        FinishRequest(responseArgs);
                        callback(responseArgs);
                    });
                }
            }
            catch (Exception ex)
            {
                // This path handles a synchronous throw from SendBinaryAsync or SendTextAsync. The
                // caller gets an error response directly, without FinishRequest, so OnSendFinish
                // is not raised for it.
                callback(new HttpResponseArgs(requestArgs) { Exception = ex });
            }
        }

        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        /// <param name="callback">The callback.</param>
        public abstract void SendBinaryAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback);

        /// <summary>
        /// Sends a request.
        /// </summary>
        /// <param name="requestArgs">The request arguments.</param>
        /// <param name="callback">The callback.</param>
        public abstract void SendTextAsync(HttpRequestArgs requestArgs, Action1<HttpResponseArgs> callback);

        /// <summary>
        /// A method to shutdown the transfer.
        /// </summary>
        public abstract void Shutdown();

        private void StartRequest(HttpRequestArgs requestArgs)
        {
            RaiseOnSendStart(requestArgs);
        }

        /// <summary>
        /// Mutates responseArgs.Exception in place before the finish event and before the caller
        /// sees the response. Other exception types pass through unchanged.
        /// </summary>
        private void FinishRequest(HttpResponseArgs responseArgs)
        {
            if (responseArgs.Exception != null)
            {
                WebException webException = responseArgs.Exception as WebException;
                if (webException != null)
                {
                    try
                    {
                        // A WebException with a response, such as an HTTP error status, has its
                        // body read. A non-empty body becomes the message of a new WebException.
                        // That new exception wraps the original and keeps its Status and Response.
                        if (webException.Response != null)
                        {
                            // Both using blocks dispose the stream and reader even if reading
                            // fails. Any failure here is swallowed by the empty catch, and the
                            // original exception stays.
                            using (System.IO.Stream stream = webException.Response.GetResponseStream())
                            using (StreamReader streamReader = new StreamReader(stream))
                            {
                                string responseText = streamReader.ReadToEnd();
                                if (!string.IsNullOrEmpty(responseText))
                                {
                                    responseArgs.Exception = new WebException(responseText, webException, webException.Status, webException.Response);
                                }
                            }
                        }
                    }
                    catch (Exception)
                    {
                    }
                }
                else
                {
                    System.Security.SecurityException secException = responseArgs.Exception as System.Security.SecurityException;
                    if (secException != null)
                    {
                        try
                        {
                            // Adds a hint about cross-domain restrictions to the message and keeps
                            // the original exception as the inner exception.
                            responseArgs.Exception = new Exception(string.Format("Security error (possible cross-domain restrictions). {0}", secException.Message), secException);
                        }
                        catch (Exception)
                        {
                            // If building the wrapper throws, the original SecurityException is
                            // restored.
                            responseArgs.Exception = secException;
                        }
                    }
                }
            }
            RaiseOnSendFinish(responseArgs);
        }

        private void RaiseOnSendStart(HttpRequestArgs requestArgs)
        {
            // Copying the event to a local means a handler removed between the null check and the
            // call cannot cause a null invocation.
            var onSendStart = OnSendStart;
            if (onSendStart != null)
            {
                onSendStart(new HttpSendStartArgs
                {
                    Sender = requestArgs.Sender,
                    RequestBinaryContent = requestArgs.BinaryContent,
                    RequestTextContent = requestArgs.TextContent
                });
            }
        }

        private void RaiseOnSendFinish(HttpResponseArgs responseArgs)
        {            
            var onSendFinish = OnSendFinish;
            if (onSendFinish != null)
            {                
                // The finish arguments carry both the request content and the response content,
                // taken from responseArgs.RequestArgs. The exception is not included, so handlers
                // can only infer failure from missing response content.
                onSendFinish(new HttpSendFinishArgs
                {
                    Sender = responseArgs.RequestArgs.Sender,
                    RequestBinaryContent = responseArgs.RequestArgs.BinaryContent,
                    RequestTextContent = responseArgs.RequestArgs.TextContent,
                    ResponseBinaryContent = responseArgs.BinaryContent,
                    ResponseTextContent = responseArgs.TextContent,
                    ResponseHeaders = responseArgs.Headers
                });
            }
        }

        /// <summary>
        /// Adds a query to a URL.
        /// </summary>
        /// <param name="url">The URL.</param>
        /// <param name="key">The key.</param>
        /// <returns>The URL.</returns>
        public static string AddQueryToUrl(string url, string key)
        {
            // A null value is turned into an empty string further down, so this produces "key="
            // with nothing after the equals sign.
            return AddQueryToUrl(url, key, null);
        }

        /// <summary>
        /// Adds a query to a URL.
        /// </summary>
        /// <param name="url">The URL.</param>
        /// <param name="key">The key.</param>
        /// <param name="value">The value.</param>
        /// <returns>The URL.</returns>
        public static string AddQueryToUrl(string url, string key, string value)
        {
            if (string.IsNullOrEmpty(key)) { return url; }
            if (value == null) { value = string.Empty; }
            key = Uri.EscapeDataString(key);
            value = Uri.EscapeDataString(value);
            return url + (url.IndexOf("?", StringComparison.OrdinalIgnoreCase) == -1 ? "?" : "&") + key + "=" + value;
        }

        /// <summary>
        /// Defaults to the 26 lowercase ASCII letters.
        /// </summary>
        private static string _WildcardCharacters = "abcdefghijklmnopqrstuvwxyz";
        /// <summary>
        /// The characters from which to sample for a wildcard replacement.
        /// </summary>
        public static string WildcardCharacters
        {
            get
            {
                return _WildcardCharacters;
            }
            set
            {
                _WildcardCharacters = value;
            }
        }

        /// <summary>
        /// Gets a random wildcard character.
        /// </summary>
        /// <returns>The character.</returns>
        public static string GetRandomWildcardCharacter()
        {
            string chars = WildcardCharacters;
            var random = new Randomizer();
            // A new Randomizer is created on each call. The index it returns selects a single
            // character with Substring.
            int nextIndex = random.Next(chars.Length);
            return chars.Substring(nextIndex, 1);
        }

        /// <summary>
        /// Replaces all wildcards in a string.
        /// </summary>
        /// <param name="url">The string.</param>
        /// <returns>The new string.</returns>
        public static string ReplaceWildcards(string url)
        {
            // One character is drawn per call and used for every "*", so all wildcards in a string
            // get the same letter. For example, "a*b*" becomes "aqbq" if "q" is drawn.
            return url.Replace("*", GetRandomWildcardCharacter());
        }
    }
}
