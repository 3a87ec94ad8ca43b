using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an ordered collection of Connection objects.
    /// </summary>
    [ComVisible(true)]
    public class ConnectionCollection : Collection<Connection, ConnectionCollection>
    {
        /// <summary>
        /// Gets the specified connection by id.
        /// </summary>
        public Connection GetById(string id)
        {
            // Returns null both when the id is unknown and when no connection is stored under it;
            // use TryGetById to tell a miss apart from a lookup.
            Connection connection = null;
            lock (_LookupLock)
            {
                // The lookup dictionaries are guarded by their own lock, separate from the list
                // lock held by the base collection.
                if (_LookupByInternalId.TryGetValue(id, out connection))
                {
                    return connection;
                }
            }
            return null;
        }

        /// <summary>
        /// Gets the specified connection by external id.
        /// </summary>
        public Connection GetByExternalId(string id)
        {
            // The external-id index only holds connections whose external id was non-null when
            // added or when it last changed.
            Connection connection = null;
            lock (_LookupLock)
            {
                if (_LookupByExternalId.TryGetValue(id, out connection))
                {
                    return connection;
                }
            }
            return null;
        }

        /// <summary>
        /// Attempts to get the specified connection by id.
        /// </summary>
        /// <param name="id">The id to use as the lookup.</param>
        /// <param name="connection">The connection found.</param>
        /// <returns>True if found.</returns>
        public bool TryGetById(string id, out Connection connection)
        {
            lock (_LookupLock)
            {
                return _LookupByInternalId.TryGetValue(id, out connection);
            }
        }

        /// <summary>
        /// Attempts to get the specified connection by external id.
        /// </summary>
        /// <param name="id">The external id to use as the lookup.</param>
        /// <param name="connection">The connection found.</param>
        /// <returns>True if found.</returns>
        public bool TryGetByExternalId(string id, out Connection connection)
        {
            lock (_LookupLock)
            {
                return _LookupByExternalId.TryGetValue(id, out connection);
            }
        }

        /// <summary>
        /// Gets called when Add() succeeds. Perform additional actions here.
        /// </summary>
        /// <param name="value">The value that was added.</param>
        protected override void AddSuccess(Connection value)
        {
            base.AddSuccess(value);
            // The item is already in the base list before the indexes are updated, so a concurrent
            // GetById may briefly miss a connection that enumeration already shows.
            lock (_LookupLock)
            {
                // Indexing by assignment means a second connection with the same id replaces the
                // first in the index, while both stay in the list.
                _LookupByInternalId[value.Id] = value;
                var externalId = value.ExternalId;
                if (externalId != null)
                {
                    _LookupByExternalId[externalId] = value;
                }
                // Unsubscribing before subscribing keeps exactly one handler attached if the same
                // connection is added twice.
                value.OnExternalIdChange -= ProcessExternalIdChange;
                value.OnExternalIdChange += ProcessExternalIdChange;
            }
        }

        /// <summary>
        /// Gets called when Remove() succeeds. Perform additional actions here.
        /// </summary>
        /// <param name="value">The value that was added.</param>
        protected override void RemoveSuccess(Connection value)
        {
            base.RemoveSuccess(value);
            lock (_LookupLock)
            {
                // Removing by id drops the index entry even if it now points to a different
                // connection that shares the id.
                _LookupByInternalId.Remove(value.Id);
                var externalId = value.ExternalId;
                if (externalId != null)
                {
                    _LookupByExternalId.Remove(externalId);
                }
                // Detaching the handler stops a removed connection from rewriting this
                // collection's external-id index.
                value.OnExternalIdChange -= ProcessExternalIdChange;
            }
        }

        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        protected override Connection[] ArrayFromList(List<Connection> list)
        {
            return list.ToArray();
        }

        /// <summary>
        /// Creates an instance of this collection.
        /// </summary>
        protected override ConnectionCollection CreateCollection()
        {
            return new ConnectionCollection();
        }

        private Dictionary<string, Connection> _LookupByExternalId = new Dictionary<string, Connection>();
        private Dictionary<string, Connection> _LookupByInternalId = new Dictionary<string, Connection>();
        private object _LookupLock = new object();

        /// <summary>
        /// Runs when a connection's external id changes; the old key is removed and the current one
        /// re-added, so the index follows the connection's latest external id.
        /// </summary>
        private void ProcessExternalIdChange(string internalId, string oldExternalId)
        {
            lock (_LookupLock)
            {
                Connection connection = null;
                // Changes from connections not indexed by internal id are ignored.
                if (_LookupByInternalId.TryGetValue(internalId, out connection))
                {
                    var externalId = connection.ExternalId;
                    // A null old id means the connection had no external-id entry, so there is
                    // nothing to remove.
                    if (oldExternalId != null)
                    {
                        _LookupByExternalId.Remove(oldExternalId);
                    }
                    if (externalId != null)
                    {
                        _LookupByExternalId[externalId] = connection;
                    }
                }
            }
        }
    }
}
