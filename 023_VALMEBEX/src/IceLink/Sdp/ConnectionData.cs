using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents connection data for a session or media.
    /// </summary>
    [ComVisible(true)]
    public class ConnectionData
    {
        /// <summary>
        /// The network type.
        /// </summary>
        public string NetworkType { get; set; }

        /// <summary>
        /// The address type.
        /// </summary>
        public string AddressType { get; set; }

        /// <summary>
        /// The connection address.
        /// </summary>
        public string ConnectionAddress { get; set; }

        /// <summary>
        /// Creates an instance of the ConnectionData class.
        /// </summary>
        /// <param name="connectionAddress"></param>
        public ConnectionData(string connectionAddress)
        {
            // Only null is rejected here. Whether an empty string is handled depends on
            // GetAddressTypeForAddress.
            if (connectionAddress == null) { throw new Exception("connectionAddress cannot be null."); }
            this.Update(connectionAddress);
        }

        /// <summary>
        /// Updates the connection data
        /// </summary>
        /// <param name="connectionAddress"></param>
        public void Update(string connectionAddress)
        {
            // Update always resets the network type to Internet and re-derives the address type
            // from the address. Any values set earlier, including parsed ones, are overwritten.
            this.NetworkType = VALMEBEX.IceLink.Sdp.NetworkType.Internet;
            this.AddressType = VALMEBEX.IceLink.Sdp.AddressType.GetAddressTypeForAddress(connectionAddress);
            this.ConnectionAddress = connectionAddress;
        }

        /// <summary>
        /// Returns a string representation of this connection data.
        /// </summary>
        public override string ToString()
        {
            // Produces "c=<network> <addrtype> <address>", using the fields as they currently are.
            StringBuilder sb = new StringBuilder();
            sb.Append("c=");
            sb.Append(this.NetworkType);
            sb.Append(" ");
            sb.Append(this.AddressType);
            sb.Append(" ");
            sb.Append(this.ConnectionAddress);
            return sb.ToString();
        }

        /// <summary>
        /// Parses connection data.
        /// </summary>
        /// <param name="s"></param>
        /// <returns></returns>
        public static ConnectionData Parse(string s)
        {
            // Expects "c=" followed by at least three space-separated fields. Fewer fields throw,
            // and extra fields are ignored. Repeated spaces shift the fields.
            s = s.Substring(2);
            string[] split = s.Split(' ');
            string networkType = split[0];
            string addressType = split[1];
            string connectionAddress = split[2];
            // The constructor derives the types from the address first. The lines that follow then
            // overwrite them with the parsed text, so the output reproduces the input.
            ConnectionData connectionData = new ConnectionData(connectionAddress);
            connectionData.NetworkType = networkType;
            connectionData.AddressType = addressType;
            return connectionData;
        }
    }
}
