using System;
using System.Runtime.InteropServices;
using System.Text;

namespace VALMEBEX.IceLink.Sdp
{
    /// <summary>
    /// Represents an origin for a session.
    /// </summary>
    [ComVisible(true)]
    public class Origin
    {
        /// <summary>
        /// Gets the username.
        /// </summary>
        public string Username { get; set; }

        /// <summary>
        /// Gets the session ID.
        /// </summary>
        public long SessionId { get; set; }

        /// <summary>
        /// Gets the session version.
        /// </summary>
        public long SessionVersion { get; set; }

        /// <summary>
        /// Gets the network type.
        /// </summary>
        public string NetworkType { get; set; }

        /// <summary>
        /// Gets the address type.
        /// </summary>
        public string AddressType { get; set; }

        /// <summary>
        /// Gets the unicast address.
        /// </summary>
        public string UnicastAddress { get; set; }

        /// <summary>
        /// Creates a new origin with the specified unicast address.
        /// </summary>
        /// <param name="unicastAddress">The unicast address.</param>
        public Origin(string unicastAddress)
            : this(unicastAddress, "-")
        {
        }

        /// <summary>
        /// Creates a new origin with the specified unicast address and username.
        /// </summary>
        /// <param name="unicastAddress">The unicast address.</param>
        /// <param name="username">The username.</param>
        public Origin(string unicastAddress, string username)
        {
            // The address is required because the address type is derived from it; the username
            // may be null.
            if (unicastAddress == null)
            {
                throw new Exception("unicastAddress cannot be null.");
            }
            Username = username;
            // Each new origin gets a random session id and a version taken from the current Unix
            // time, so two origins made in the same second share a version.
            SessionId = GenerateSessionId();
            SessionVersion = GenerateSessionVersion();
            NetworkType = Sdp.NetworkType.Internet;
            AddressType = Sdp.AddressType.GetAddressTypeForAddress(unicastAddress);
            UnicastAddress = unicastAddress;
        }

        private long GenerateSessionId()
        {
            return LockedRandomizer.NextLong();
        }

        private long GenerateSessionVersion()
        {
            return UnixTimestamp.UtcNow;
        }

        /// <summary>
        /// Gets the origin as a string.
        /// </summary>
        /// <returns>The origin.</returns>
        public override string ToString()
        {
            // The six fields are written separated by single spaces in "o=" order: username, id,
            // version, network type, address type, address.
            StringBuilder builder = new StringBuilder();
            builder.Append(Username);
            builder.Append(" ");
            builder.Append(SessionId.ToString());
            builder.Append(" ");
            builder.Append(SessionVersion.ToString());
            builder.Append(" ");
            builder.Append(NetworkType);
            builder.Append(" ");
            builder.Append(AddressType);
            builder.Append(" ");
            builder.Append(UnicastAddress);
            return builder.ToString();
        }

        /// <summary>
        /// Parses an origin.
        /// </summary>
        /// <param name="s">The string.</param>
        /// <returns>The origin.</returns>
        public static Origin Parse(string s)
        {
            // Exactly six space-separated tokens are expected; fewer throw, and extra tokens are
            // ignored.
            string[] tokens = s.Split(' ');
            string username = tokens[0];

            // The constructor generates an id and version, and the initializer then overwrites
            // them, along with the network and address types it derived, using the parsed values.
            return new Origin(tokens[5], username)
            {
                SessionId = ParseAssistant.ParseLongValue(tokens[1]),
                SessionVersion = ParseAssistant.ParseLongValue(tokens[2]),
                NetworkType = tokens[3],
                AddressType = tokens[4]
            };
        }
    }
}
