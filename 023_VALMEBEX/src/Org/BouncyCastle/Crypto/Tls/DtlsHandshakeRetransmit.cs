/*
 * Callback for a handshake record received in a given epoch, passed as a buffer, offset and
 * length.
 */
namespace Org.BouncyCastle.Crypto.Tls
{
    internal interface DtlsHandshakeRetransmit
    {
        /// <exception cref="IOException"/>
        void ReceivedHandshakeRecord(int epoch, byte[] buf, int off, int len);
    }
}
