/*
 * Downloads a URL and resolves a promise with the response body as a data buffer, so callers get a
 * future at once and it settles later inside the transfer's callback. The body is
 * bzip2-decompressed first when the Content-Type header or the URL's extension marks it as bzip2.
 * The overload that takes a file path chains on this download and writes the buffer to that file.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// An HTTP file transfer.
    /// </summary>
    [ComVisibleAttribute(true)]
    public class HttpFileTransfer
    {
        /// <summary>
        /// Downloads the file at a url.
        /// </summary>
        /// <param name="url">The url.</param>
        /// <param name="filePath">The file path.</param>
        public static Future<object> DownloadFile(string url, string filePath)
        {
            return DownloadFile(url).Then(buffer =>
                {
                    var stream = new FileStream(filePath);
                    // Write access opens the file in append mode and first creates any missing
                    // directory, so bytes from an earlier download at the same path are kept and
                    // the new bytes are added after them.
                    stream.Open(FileStreamAccess.Write);
                    stream.Write(buffer.Data, buffer.Index, buffer.Length);
                    stream.Close();
                    return Promise<object>.ResolveNow();
                });
        }

        /// <summary>
        /// Downloads the file at a url.
        /// </summary>
        /// <param name="url">The url.</param>
        public static Future<DataBuffer> DownloadFile(string url)
        {
            return DownloadFile(new Promise<DataBuffer>(), url);
        }

        private static Future<DataBuffer> DownloadFile(Promise<DataBuffer> promise, string url)
        {
            var requestArgs = new HttpRequestArgs
            {
                Method = HttpMethod.Get,
                Url = url
            };
            var httpTransfer = HttpTransferFactory.GetHttpTransfer();
            httpTransfer.SendAsync(requestArgs, responseArgs =>
            {
                // A transport error or a status of 400 or above rejects the promise and returns.
                // In that case the body is never unwrapped.
                if (responseArgs.Exception != null) { promise.Reject(responseArgs.Exception); return; }
                if (responseArgs.StatusCode >= 400) { promise.Reject(new Exception(string.Format("Could not download file {0}. Server responded with status code {1}.", url, responseArgs.StatusCode.ToString()))); return; }
                if (responseArgs.Headers["Content-Type"] == "application/x-bzip2" || url.EndsWith(".bz2"))
                {
                    BZip2.Decompressor decompressor = new BZip2.Decompressor(DataBuffer.Wrap(responseArgs.BinaryContent));
                    // The initial capacity guesses that the output is three times the compressed
                    // size.
                    DataBufferStream output = new DataBufferStream(3 * responseArgs.BinaryContent.Length);
                    byte[] b = new byte[2048];
                    // Decompresses in 2048-byte chunks until Read returns zero or less, appending
                    // only the n bytes each call produced.
                    int n = decompressor.Read(b, 0, b.Length);
                    while (n > 0)
                    {
                        output.WriteBytes(b, 0, n);
                        n = decompressor.Read(b, 0, b.Length);
                    }
                    promise.Resolve(output.Buffer);
                }
                else
                {
                    promise.Resolve(DataBuffer.Wrap(responseArgs.BinaryContent));
                }
            });
            // Returned before the response arrives. Resolve or Reject happens later in the
            // callback above.
            return promise;
        }
    }
}
