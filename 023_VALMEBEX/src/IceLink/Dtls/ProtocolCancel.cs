/*
 * Lets a blocking DTLS handshake be stopped from outside. CancelableTransport wraps the datagram
 * transport that the handshake reads and writes. Once it is cancelled, every Receive and Send
 * throws a fatal user_canceled alert. The Connect and Accept overrides in both namespaces put the
 * wrapper in place and keep it, so their Cancel can reach the handshake that is running.
 */
using Org.BouncyCastle.Crypto.Tls;

namespace VALMEBEX.IceLink.Dtls
{
    /// <summary>
    /// Passes datagrams to the transport until Cancel is called; after that every receive and send
    /// fails, which ends a blocking handshake.
    /// </summary>
    internal class CancelableTransport : DatagramTransport
    {
        private DatagramTransport _Transport;
        /// <summary>
        /// This is volatile because Cancel is meant to be called from a thread other than the one
        /// that is blocked in the handshake, which reads the flag.
        /// </summary>
        private volatile bool _Cancelled;

        public CancelableTransport(DatagramTransport transport)
        {
            _Transport = transport;
        }

        public void Cancel()
        {
            _Cancelled = true;
            // The inner transport is closed as well as the flag being set, because the flag is
            // only checked before and after the inner Receive and not while it waits.
            _Transport.Close();
        }

        public int GetReceiveLimit() { return _Transport.GetReceiveLimit(); }

        public int GetSendLimit() { return _Transport.GetSendLimit(); }

        public int Receive(byte[] buf, int off, int len, int waitMillis)
        {
            CheckCancelled();
            int received = _Transport.Receive(buf, off, len, waitMillis);
            // This check runs after the receive as well, so a receive that ends after Cancel
            // throws instead of handing data to the handshake.
            CheckCancelled();
            return received;
        }

        public void Send(byte[] buf, int off, int len)
        {
            CheckCancelled();
            _Transport.Send(buf, off, len);
        }

        public void Close()
        {
            _Transport.Close();
        }

        private void CheckCancelled()
        {
            if (_Cancelled)
            {
                // The alert is thrown out through the BouncyCastle handshake code, so Connect or
                // Accept ends with this exception.
                throw new TlsFatalAlert(AlertDescription.user_canceled);
            }
        }
    }

    internal partial class ClientProtocol
    {
        private CancelableTransport _Transport;

        /// <summary>
        /// This hides the base Connect with new instead of overriding it, so only a call made
        /// through a ClientProtocol reference gets the cancelable wrapper.
        /// </summary>
        public new DtlsTransport Connect(TlsClient client, DatagramTransport transport)
        {
            _Transport = new CancelableTransport(transport);
            return base.Connect(client, _Transport);
        }

        /// <summary>
        /// Aborts the handshake by closing its transport.
        /// </summary>
        public void Cancel()
        {
            // Before Connect there is no transport yet, so Cancel does nothing.
            if (_Transport != null) { _Transport.Cancel(); }
        }
    }

    internal partial class ServerProtocol
    {
        private CancelableTransport _Transport;

        public new DtlsTransport Accept(TlsServer server, DatagramTransport transport)
        {
            _Transport = new CancelableTransport(transport);
            return base.Accept(server, _Transport);
        }

        /// <summary>
        /// Aborts the handshake by closing its transport.
        /// </summary>
        public void Cancel()
        {
            if (_Transport != null) { _Transport.Cancel(); }
        }
    }
}

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
    internal partial class ClientProtocol
    {
        private CancelableTransport _Transport;

        /// <summary>
        /// CancelableTransport is found in the enclosing Dtls namespace, so both protocol pairs
        /// share the same wrapper.
        /// </summary>
        public new DtlsTransport Connect(TlsClient client, DatagramTransport transport)
        {
            _Transport = new CancelableTransport(transport);
            return base.Connect(client, _Transport);
        }

        /// <summary>
        /// Aborts the handshake by closing its transport.
        /// </summary>
        public void Cancel()
        {
            if (_Transport != null) { _Transport.Cancel(); }
        }
    }

    internal partial class ServerProtocol
    {
        private CancelableTransport _Transport;

        public new DtlsTransport Accept(TlsServer server, DatagramTransport transport)
        {
            _Transport = new CancelableTransport(transport);
            return base.Accept(server, _Transport);
        }

        /// <summary>
        /// Aborts the handshake by closing its transport.
        /// </summary>
        public void Cancel()
        {
            // Calling Cancel again only sets the flag once more and closes the inner transport
            // again.
            if (_Transport != null) { _Transport.Cancel(); }
        }
    }
}
