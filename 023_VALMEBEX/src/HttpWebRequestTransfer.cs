/*
 * Sends HTTP requests through HttpWebRequest, either blocking or by callback, and turns each reply
 * into an HttpResponseArgs holding status, headers and body. Text sends encode their text as UTF-8
 * and reuse the binary path. CreateRequest builds and configures each request, ReadContent reads
 * and decompresses the reply, and ProcessBinaryResponse fills the result. The async path runs in
 * two phases, request stream then response, and each phase gets its own TimeoutTimer kept on a
 * shared state object. Errors in that path go to the callback instead of being thrown.
 */
using System;
using System.Linq;
using System.Text;
using System.Net;
using System.IO;
using System.Runtime.InteropServices;
using System.IO.Compression;


namespace VALMEBEX
{
  [ComVisible(true)]
  public class HttpWebRequestTransfer : HttpTransfer
  {
    public static string GetPlatformCode()
    {
      return "dn";
    }

    #region Synchronous Execution

    public override HttpResponseArgs SendBinary( HttpRequestArgs requestArgs )
    {
      HttpWebRequest request = CreateRequest( requestArgs );
      // Only this blocking path sets the request's own Timeout; the async path relies on
      // TimeoutTimer instead.
      request.Timeout = requestArgs.Timeout;

      // The body is written before GetResponse, because HttpWebRequest sends the request when the
      // response is asked for.
      if( requestArgs.BinaryContent != null )
      {
        using( Stream requestStream = request.GetRequestStream() )
        {
          WriteContent( requestStream, requestArgs.BinaryContent );
        }
      }

      try
      {
        using( HttpWebResponse response = (HttpWebResponse)request.GetResponse() )
        {
          return ProcessBinaryResponse( response, requestArgs );
        }
      }
      catch( WebException ex )
      {
        //handle protocol errors that return response content (like 404)
        try
        {
          // Status codes such as 404 raise WebException but still carry a response, so that
          // response is processed and returned like a normal one, with its StatusCode set.
          if( ex.Response != null && ex.Response is HttpWebResponse )
          {
            HttpWebResponse response = (HttpWebResponse)ex.Response;
            return ProcessBinaryResponse( response, requestArgs );
          }
        }
        catch( Exception ) { }

        // If there was no response, or reading it failed, the original WebException is rethrown
        // unchanged.
        throw;
      }
    }
    #endregion

    #region Synchronous Text Execution

    public override HttpResponseArgs SendText( HttpRequestArgs requestArgs )
    {
      // TextContent replaces any BinaryContent already set; when TextContent is null, existing
      // BinaryContent is sent as is.
      if( requestArgs.TextContent != null )
      {
        requestArgs.BinaryContent = Encoding.UTF8.GetBytes( requestArgs.TextContent );
      }
      return this.SendBinary( requestArgs );
    }

    #endregion

    #region Asynchronous Execution

    public override void SendBinaryAsync( HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback )
    {
      HttpWebRequest request = CreateRequest( requestArgs );

      var state = new HttpWebRequestTransferState( request, requestArgs, callback );

      // Requests without a body skip the request-stream phase and go straight to waiting for the
      // response.
      if( requestArgs.BinaryContent == null )
      {
        BeginGetResponse( state );
      }
      else
      {
        BeginGetRequestStream( state );
      }
    }
    #endregion

    #region Asynchronous Text Execution

    /// <summary>
    /// This is the key under which the caller's callback is stored on the request args between
    /// SendTextAsync and SendTextAsyncCallback.
    /// </summary>
    private string CallbackKey = "fm.httpWebRequestTransfer.callback";

    public override void SendTextAsync( HttpRequestArgs requestArgs, SingleAction<HttpResponseArgs> callback )
    {
      if( requestArgs.TextContent != null )
      {
        requestArgs.BinaryContent = Encoding.UTF8.GetBytes( requestArgs.TextContent );
      }

      // The caller's callback rides on the request args so the shared binary path can deliver to
      // SendTextAsyncCallback. That method removes the callback again, so the args do not keep it
      // after the call.
      requestArgs.SetDynamicValue( CallbackKey, callback );
      this.SendBinaryAsync( requestArgs, this.SendTextAsyncCallback );
    }

    private void SendTextAsyncCallback( HttpResponseArgs responseArgs )
    {
      // Timeout handlers also call state.Callback, which on the text path is this method, so
      // timeouts reach the caller through the same unwrapping.
      var callback = (SingleAction<HttpResponseArgs>)responseArgs.RequestArgs.GetDynamicValue( CallbackKey );
      responseArgs.RequestArgs.UnsetDynamicValue( CallbackKey );

      callback( responseArgs );
    }
    #endregion

    #region Asynch Request Stream Helpers

    private void BeginGetRequestStream( HttpWebRequestTransferState state )
    {
      var request = state.Request;
      var args = state.RequestArgs;

      // Each phase starts a fresh timer with the full args.Timeout. A request with a body and a
      // Timeout of 5000 can therefore wait up to about 5000 for the stream plus 5000 for the
      // response.
      state.Timer = new TimeoutTimer( this.BeginGetRequestStreamTimeout, state );
      state.Timer.Start( args.Timeout );

      request.BeginGetRequestStream( new AsyncCallback( this.EndGetRequestStream ), state );
    }

    private void BeginGetRequestStreamTimeout( object s )
    {
      var state = (HttpWebRequestTransferState)s;

      if( state.Request != null )
      {
        try
        {
          // Aborting makes the pending Begin call complete. Errors from Abort are swallowed so the
          // timeout is still reported through the callback.
          state.Request.Abort();
        }
        catch { }
      }

      var callback = state.Callback;
      callback( new HttpResponseArgs( state.RequestArgs ) { Exception = new Exception( "HTTP request timed out." ) } );
    }

    private void EndGetRequestStream( IAsyncResult result )
    {
      var state = (HttpWebRequestTransferState)result.AsyncState;

      var request = state.Request;
      var args = state.RequestArgs;
      var callback = state.Callback;

      // The body is written and the response phase started only when Stop returns true. Otherwise
      // this method does nothing further, and the callback is not invoked from here.
      if( state.Timer.Stop() )
      {
        try
        {
          using( Stream requestStream = request.EndGetRequestStream( result ) )
          {
            WriteContent( requestStream, args.BinaryContent );
          }

          // The response phase replaces state.Timer with its own timer, so the state object is
          // reused across both phases.
          this.BeginGetResponse( state );
        }
        catch( Exception ex )
        {
          // Failures while writing the body or starting the response phase are handed to the
          // callback as an Exception, never thrown to the async caller.
          callback( new HttpResponseArgs( args ) { Exception = ex } );
        }
      }
    }
    #endregion

    #region Asynch Response Stream Helpers

    private void BeginGetResponse( HttpWebRequestTransferState state )
    {
      var request = state.Request;
      var args = state.RequestArgs;

      state.Timer = new TimeoutTimer( this.BeginGetResponseTimeout, state );
      state.Timer.Start( args.Timeout );

      request.BeginGetResponse( new AsyncCallback( this.EndGetResponse ), state );
    }

    private void BeginGetResponseTimeout( object s )
    {
      var state = (HttpWebRequestTransferState)s;

      if( state.Request != null )
      {
        try
        {
          state.Request.Abort();
        }
        catch { }
      }

      var callback = state.Callback;
      callback( new HttpResponseArgs( state.RequestArgs ) { Exception = new Exception( "HTTP request timed out waiting for response." ) } );
    }

    private void EndGetResponse( IAsyncResult result )
    {
      var state = (HttpWebRequestTransferState)result.AsyncState;

      var request = state.Request;
      var args = state.RequestArgs;
      var callback = state.Callback;

      if( state.Timer.Stop() )
      {
        HttpResponseArgs responseArgs = null;

        try
        {
          // The using block disposes the response after ProcessBinaryResponse has read it, even
          // though ReadContent has already closed it.
          using( HttpWebResponse response = (HttpWebResponse)request.EndGetResponse( result ) )
          {
            responseArgs = this.ProcessBinaryResponse( response, args );
          }
        }
        catch( WebException ex )
        {
          responseArgs = null;

          //Not throwing from async calls for HTTP protocol errors and returning them to the calledback.
          //  Rather than BeginGetResponse throwing a WebException, pass the WebException to the calleback class with Exception property.
          //      Will throw as an expected exception by design within the protocol class — in the calling class rather than the TransferProtocol class.
          try
          {
            if( ex.Response != null && ex.Response is HttpWebResponse )
            {
              HttpWebResponse response = (HttpWebResponse)ex.Response;
              responseArgs = this.ProcessBinaryResponse( response, args );
            }
          }
          catch { }

          // This only happens when the WebException had no HTTP response, or when processing that
          // response failed.
          if( responseArgs == null ) responseArgs = new HttpResponseArgs( args ) { Exception = ex };
        }
        catch( Exception ex )
        {
          responseArgs = new HttpResponseArgs( args ) { Exception = ex };
        }

        // Exactly one callback is made here per completed response phase whose timer stop
        // succeeded, whether the response is a success, a protocol error or an exception.
        callback( responseArgs );
      }
    }
    #endregion

    #region Shared Methods

    private HttpResponseArgs ProcessBinaryResponse( HttpWebResponse response, HttpRequestArgs requestArgs )
    {
      var responseArgs = new HttpResponseArgs( requestArgs );

      responseArgs.StatusCode = (int)response.StatusCode;

      foreach( string key in response.Headers.AllKeys )
      {
        // Headers are copied one by one, so a header sent more than once arrives as the single
        // combined value that WebHeaderCollection returns for that key.
        responseArgs.Headers[key] = response.Headers[key];
      }
      responseArgs.BinaryContent = this.ReadContent( response, requestArgs );

      // Any body gets a UTF-8 TextContent unless Content-Type is exactly application/octet-stream.
      // For example, a text/html reply gets both BinaryContent and TextContent. A decoding failure
      // leaves TextContent unset while BinaryContent is kept.
      if( responseArgs.BinaryContent != null && responseArgs.Headers["Content-Type"] != "application/octet-stream" )
      {
        try
        {
          responseArgs.TextContent = Encoding.UTF8.GetString( responseArgs.BinaryContent, 0, responseArgs.BinaryContent.Length );
        }
        catch( Exception ) { }
      }

      return responseArgs;
    }

    /// <summary>
    /// Nothing is held between requests, so there is nothing to release.
    /// </summary>
    public override void Shutdown()
    {
      //nothing to do
    }

    private void WriteContent( Stream requestStream, byte[] content )
    {
      try
      {
        // Callers pass non-null content only; both call sites check BinaryContent before writing.
        requestStream.Write( content, 0, content.Length );
      }
      finally
      {
        try
        {
          // The stream is closed even if Write throws. Errors on close are swallowed so they
          // cannot hide the write error.
          requestStream.Close();
        }
        catch { }
      }
    }

    private byte[] ReadContent( HttpWebResponse response, HttpRequestArgs args )
    {
      byte[] responseContent = null;

      Stream responseStream = null;

      try
      {
        responseStream = response.GetResponseStream();

        //handle decompression
        string contentEncoding = response.ContentEncoding.ToLower();
        // The check is on lowercased substrings, so values such as "GZIP" or "x-gzip" also select
        // gzip. Unrecognised encodings leave the raw stream in place.
        if( contentEncoding.Contains( "gzip" ) )
        {
          responseStream = new GZipStream( responseStream, CompressionMode.Decompress );
        }
        else if( contentEncoding.Contains( "deflate" ) )
        {
          responseStream = new DeflateStream( responseStream, CompressionMode.Decompress );
        }

        // The body is copied in 16384-byte chunks. For example, a 40000-byte body takes reads of
        // 16384, 16384 and 7232 bytes, then a read of 0 ends the loop.
        byte[] chunk = new byte[16384];

        using( var output = new MemoryStream() )
        {
          try
          {
            int bytesRead = 0;
            while( ( bytesRead = responseStream.Read( chunk, 0, chunk.Length ) ) > 0 )
            {
              output.Write( chunk, 0, bytesRead );
            }

            responseContent = output.ToArray();
          }
          finally
          {
            try
            {
              output.Close();
            }
            catch { }
          }
        }

        //any response proccessing passed back up in the case of host-pop or cookie-injection
        if( args.OnResponseReceived != null )
        {
          var receivedArgs = new HttpResponseReceivedArgs() { Content = responseContent, RequestArgs = args, Sender = args.Sender, Response = response };
          // The hook sees the decompressed bytes along with the live response, and may replace the
          // content; whatever it leaves in Content is what gets returned.
          args.OnResponseReceived( receivedArgs );
          responseContent = receivedArgs.Content;
        }

        return responseContent;
      }
      finally
      {
        // The response stream and the response are closed here even when reading or the hook
        // throws. Close errors are swallowed so the original exception, if any, propagates.
        try
        {
          if( responseStream != null )
          {
            responseStream.Close();
            responseStream.Dispose();
          }
          response.Close();
        }
        catch { }
      }
    }
    #endregion

    #region Request Creation

    /// <summary>
    /// This static switch applies to every instance and every later request in the process.
    /// </summary>
    public static bool UseProxy
    {
      get
      {
        return _UseProxy;
      }
      set
      {
        _UseProxy = value;
      }
    }

    private static bool _UseProxy = true;

    private static HttpWebRequest CreateRequest( HttpRequestArgs args )
    {
      var request = (HttpWebRequest)HttpWebRequest.Create( args.Url );

      #region HTTP Proxy
      //Fiddler needs you to set proxy to null so it doesn't capture fiddler connections
      if( !UseProxy ) request.Proxy = null;
      #endregion

      #region Method
      // A Method value not listed here leaves HttpWebRequest's default of GET.
      switch( args.Method )
      {
        case HttpMethod.Get: request.Method = "GET"; break;
        case HttpMethod.Head: request.Method = "HEAD"; break;
        case HttpMethod.Post: request.Method = "POST"; break;
        case HttpMethod.Put: request.Method = "PUT"; break;
        case HttpMethod.Patch: request.Method = "PATCH"; break;
        case HttpMethod.Delete: request.Method = "DELETE"; break;
      }
      #endregion

      #region Headers

      var content = args.BinaryContent;

      //note: these are housed in the request properties now - setting them in headers thrws an exception
      if( content != null && args.Headers["Content-Type"] != null )
      {
        request.ContentType = args.Headers["Content-Type"];
      }

      if( args.Headers["Referer"] != null )
      {
        request.Referer = args.Headers["Referer"];
      }

      foreach( var key in args.Headers.AllKeys )
      {
        
        if( key == "Referer" ) continue;
        if( key == "Content-Type" ) continue;

        request.Headers[key] = args.Headers[key];
      }

      //the decompression stream is built off these values being sent in the response headers, so make sure this is set
      request.Headers.Add( HttpRequestHeader.AcceptEncoding, "gzip,deflate" );

      // Without this, bodies would be held back until the server answers with 100 Continue.
      // ServicePoint is shared per endpoint, so this also affects other requests to the same host.
      request.ServicePoint.Expect100Continue = false; //turning this off so the caller doesn't have to worry about it

      //http://msdn.microsoft.com/en-us/library/system.net.servicepoint.usenaglealgorithm(v=vs.80).aspx
      request.ServicePoint.UseNagleAlgorithm = false; //turning this off results in client requests being sent immediately rather than queued and condensed into longer packets before being sent (we don't want this)

      if( content != null )
      {
        // ContentLength must match the bytes written later by WriteContent, which sends
        // args.BinaryContent after this method returns.
        request.ContentLength = content.LongLength;
      }
      else
      {
        //Fiddler wasn't playing nice when you didn't include a response on a POST
        if( args.Method == HttpMethod.Post ) request.ContentLength = 0;
      }
      #endregion

      #region OnClientCreated
      if( args.OnRequestCreated != null )
      {
        var state = new HttpRequestCreatedArgs()
        {
          RequestArgs = args,
          Sender = args.Sender,
          Request = request
        };
        args.OnRequestCreated( state );

        //potential that response content has been compressed by the OnRequestCreated by request-publish (must send in uncompressed form)
        if( content != state.RequestArgs.BinaryContent )
        {
          content = state.RequestArgs.BinaryContent;
          request.ContentLength = content.LongLength;
        }
      }
      #endregion

      return request;
    }
    #endregion

  }
}
