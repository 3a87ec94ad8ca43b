/*
 * Holds one received data-channel message as text or bytes, plus a connection-info object that
 * only this assembly can set.
 */
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Makes the type visible to COM clients.
    /// </summary>
    [ComVisible(true)]
    public class DataChannelReceiveArgs
    {
        private object _RemoteConnectionInfo;

        public string DataString { get; set; }

        public DataBuffer DataBytes { get; set; }

        internal void SetRemoteConnectionInfo(object remoteConnectionInfo)
        {
            _RemoteConnectionInfo = remoteConnectionInfo;
        }
    }
}
