namespace VALMEBEX.IceLink.Virtual
{
    /// <summary>
    /// A named participant in the simulated network. Candidates relayed by the session server are
    /// handed to its connection, if it has one.
    /// </summary>
    internal class Client
    {
        #region Properties

        public string Name { get; private set; }

        public Connection Connection { get; private set; }

        public VirtualAdapter[] Adapters { get; private set; }

        #endregion


        public Client(SessionServer sessionServer, string clientName, VirtualAdapter[] adapters, Connection connection)
        {
            Name = clientName;

            Adapters = adapters;
            this.Connection = connection;
        }

        public void SetCandidate(Candidate candidate, string peerClientName)
        {
            // With no connection, relayed candidates are dropped.
            if (Connection != null)
            {
                Connection.AddRemoteCandidate(candidate);
            }
        }

        public void SessionServerNotify(SessionServerEventType eventType, string peerClientName)
        {
        }

        public void Send(string text)
        {
        }
    }
}
