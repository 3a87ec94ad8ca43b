/*
 * Pairs an array of managed sockets with one ICE server; both are set once by the constructor and
 * exposed read-only.
 */
namespace VALMEBEX.IceLink.Ice
{
    internal class SocketsServerPair
    {
        public ManagedSocket[] Sockets
        {
            get;
            private set;
        }

        public IceServer Server
        {
            get;
            private set;
        }

        public SocketsServerPair(ManagedSocket[] sockets, IceServer server)
        {
            Sockets = sockets;
            Server = server;
        }
    }
}
