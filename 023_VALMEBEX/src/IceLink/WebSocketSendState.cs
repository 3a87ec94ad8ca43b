/*
 * Pairs a send's arguments with the request bytes to be written.
 */
using System.Net.Sockets;

namespace VALMEBEX.IceLink
{
    internal class WebSocketSendState
    {
        public WebSocketSendArgs SendArgs { get; set; }
        public byte[] RequestBytes { get; set; }
    }
}
