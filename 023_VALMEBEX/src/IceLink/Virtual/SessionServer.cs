using System.Collections.Generic;

namespace VALMEBEX.IceLink.Virtual
{
    internal class SessionServer
    {
        #region Fields

        private Dictionary<string, Client> Clients = new Dictionary<string, Client>();

        private readonly object ClientsLock = new object();

        #endregion

        #region Methods
        
        public void Add(Client client)
        {
            lock (ClientsLock)
            {
                // Dictionary.Add throws on a duplicate name, so client names must be unique. The
                // new client itself is not notified.
                Clients.Add(client.Name, client);
                foreach (var otherClient in Clients.Values)
                {
                    if (otherClient != client)
                    {
                        otherClient.SessionServerNotify(SessionServerEventType.AddedClient, client.Name);
                    }
                }
            }
        }

        public void Remove(Client client)
        {
            lock (ClientsLock)
            {
                // The removed client is already gone from the dictionary, so it receives no
                // notification of its own removal.
                Clients.Remove(client.Name);
                foreach (var otherClient in Clients.Values)
                {
                    otherClient.SessionServerNotify(SessionServerEventType.RemovedClient, client.Name);
                }
            }
        }

        /// <summary>
        /// Relays the candidate to every client except the sender. Notification happens under the
        /// lock, so a callback that calls back into this server from another thread can block.
        /// </summary>
        public void SendCandidate(Candidate candidate, string sourceClientName)
        {
            lock (ClientsLock)
            {
                foreach (var client in Clients.Values)
                {
                    if (client.Name != sourceClientName)
                    {
                        client.SetCandidate(candidate, sourceClientName);
                    }
                }
            }
        }

        private Client GetClient(string clientName)
        {
            Client client = null;
            lock (ClientsLock)
            {
                Clients.TryGetValue(clientName, out client);
            }
            return client;
        }

        #endregion
    }
}
