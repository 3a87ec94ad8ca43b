/*
 * Contract for TLS compression that wraps streams for compressing and decompressing.
 */
using Stream = System.IO.Stream;

namespace Org.BouncyCastle.Crypto.Tls
{
    public interface TlsCompression
    {
        Stream Compress(Stream output);

        Stream Decompress(Stream output);
    }
}
