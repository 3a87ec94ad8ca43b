using System.Net;
using System;
using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an ICE server.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class IceServer
	{
        /// <summary>
        /// Falls back to a one-element array built from the single address and caches it, so later
        /// reads of either property stay consistent.
        /// </summary>
        internal string[] IPAddresses
        {
            get
            {
                if (_IPAddresses == null && _IPAddress != null)
                {
                    _IPAddresses = new string[] { _IPAddress };
                }
                return _IPAddresses;
            }
            set
            {
                _IPAddresses = value;
            }
        }
        private string[] _IPAddresses;

        internal string IPAddress
        {
            get
            {
                // Falls back to the first entry of the list and caches it; an empty list leaves
                // the address null.
                if (_IPAddress == null && _IPAddresses != null && _IPAddresses.Length > 0)
                {
                    _IPAddress = _IPAddresses[0];
                }
                return _IPAddress;
            }
            set
            {
                _IPAddress = value;
            }
        }
        private string _IPAddress;

        /// <summary>
        /// The server URL.
        /// </summary>
        public string Url
        {
            get;
            private set;
        }

        /// <summary>
        /// The username.
        /// </summary>
        public string Username
        {
            get;
            private set;
        }

        /// <summary>
        /// The password.
        /// </summary>
        public string Password
        {
            get;
            private set;
        }

        /// <summary>
        /// Used only by FromJson, which fills the properties without the scheme and credential
        /// checks the public constructors apply.
        /// </summary>
        private IceServer()
        {
        }

        /// <summary>
        /// Create an ICE server entry.
        /// </summary>
        public IceServer(string url)
        {
            // A turn or turns URL is rejected here because this overload has no credentials to
            // give it.
            if (string.IsNullOrEmpty(url))
            {
                throw new System.Exception("URL cannot be null or empty.");
            }
            else if (url.StartsWith("turn:") || url.StartsWith("turns:"))
            {
                throw new System.Exception("TURN servers require a username and password.");
            }
            // A URL with no scheme is taken as plain STUN, e.g. "host:3478" becomes
            // "stun:host:3478".
            if (!(url.StartsWith("stun:") || url.StartsWith("stuns:")))
            {
                url = string.Format("stun:{0}", url);
            }
            // UDP is the default transport, so "stun:host" becomes "stun:host?transport=udp"; a
            // URL that already names a transport keeps it.
            if (!url.Contains("?transport="))
            {
                url = string.Format("{0}?transport=udp", url);
            }
            Url = url;
        }

        /// <summary>
        /// Create an ICE server entry.
        /// </summary>
        public IceServer(string url, string username, string password)
        {
            // Empty strings pass the username and password checks; only null is rejected.
            if (string.IsNullOrEmpty(url))
            {
                throw new System.Exception("URL cannot be null or empty.");
            }
            else if (username == null)
            {
                throw new System.Exception("Username cannot be null.");
            }
            else if (password == null)
            {
                throw new System.Exception("Password cannot be null.");
            }
            else if (url.StartsWith("stun:") || url.StartsWith("stuns:"))
            {
                throw new System.Exception("STUN servers do not have a username or password.");
            }
            // A URL with no scheme is taken as plain TURN. Unlike the STUN overload no transport
            // suffix is added, so IsUdp and IsTcp both read true.
            if (!(url.StartsWith("turn:") || url.StartsWith("turns:")))
            {
                url = string.Format("turn:{0}", url);
            }
            Url = url;
			Username = username;
			Password = password;
        }

        /// <summary>
        /// Is this a STUN server?
        /// </summary>
        public bool IsStun
        {
            get
            {
                return (Url.StartsWith("stun:") || Url.StartsWith("stuns:"));
            }
        }

        /// <summary>
        /// Is this a TURN server?
        /// </summary>
        public bool IsTurn
        {
            get
            {
                return (Url.StartsWith("turn:") || Url.StartsWith("turns:"));
            }
        }

        /// <summary>
        /// Is the server to use transport security?
        /// </summary>
        public bool IsSecure
        {
            get
            {
                return (Url.StartsWith("stuns:") || Url.StartsWith("turns:"));
            }
        }

        /// <summary>
        /// Is the server to use UDP transport?
        /// </summary>
        public bool IsUdp
        {
            get
            {
                // True unless the URL ends with the TCP suffix, so a URL with no transport suffix
                // counts as both UDP and TCP.
                return !Url.EndsWith("?transport=tcp");
            }
        }

        /// <summary>
        /// Is the server to use TCP transport?
        /// </summary>
        public bool IsTcp
        {
            get
            {
                // True unless the URL ends with the UDP suffix, so STUN URLs built by the
                // constructor are never TCP unless a TCP suffix was given.
                return !Url.EndsWith("?transport=udp");
            }
        }

        /// <summary>
        /// The server hostname or IP address.
        /// </summary>
        public string Host
        {
            get
            {
				string host;
				int port;
                ParseAddress(Url, out host, out port);
                return host;
            }
        }

        /// <summary>
        /// The server port number.
        /// </summary>
        public int Port
        {
            get
            {
				string host;
				int port;
				ParseAddress(Url, out host, out port);
                // -1 means the URL has no port, so the default is picked by scheme. Any other
                // scheme, such as stuns, falls through to DefaultStunsPort.
                if (port == -1)
                {
                    //defaults
                    if (!this.IsSecure && this.IsTurn)
                    {
                        return DefaultTurnPort;
                    }
                    else if (!this.IsSecure && this.IsStun)
                    {
                        return DefaultStunPort;
                    }
                    else if (this.IsSecure && this.IsTurn)
                    {
                        return DefaultTurnsPort;
                    }
                    return DefaultStunsPort;
                }
                return port;
            }
        }

        private static bool ParseAddress(string address, out string host, out int port)
        {
            // Outputs default to no host and port -1; a null address returns false, and every
            // other input returns true.
            host = null;
            port = -1;
            if (address == null)
            {
                return false;
            }

            //remove transport if present
            address = address.Split('?')[0];

            //remove protocol if present
            if (address.StartsWith("stun:") || address.StartsWith("stuns:") || address.StartsWith("turn:") || address.StartsWith("turns:"))
            {
                // Only the first colon is cut so the colons of a bare IPv6 address or a port
                // survive.
                address = address.Substring(address.IndexOf(":") + 1);
            }

            // A bracketed IPv6 host; "[::1]:5000" gives host "::1" and port 5000.
            if (address.StartsWith("["))
            {
                //ipv6
                address = address.Substring(1, address.Length - 1);
                //[2001:db8:85a3:8d3:1:0:0:0]:8080 or [2001:db8:85a3:8d3:1:0:0:0]
                var parts = address.Split(']');
                host = parts[0];
                if (parts.Length > 1 && parts[1].StartsWith(":"))
                {
                    //port
                    port = ParsePort(parts[1].Substring(1));
                }
            }
            else
            {
                //ipv4
					var parts = address.Split(':');
                // Splitting on ':' tells the cases apart by count: one part is a bare host, two
                // parts are host and port.
                if (parts.Length == 1)
                {
                    //just an address
                    host = address;
                }
                else if (parts.Length == 2)
                {
                    //address and port
                    host = parts[0];
                    port = ParsePort(parts[1]);
                }
                else if (parts.Length > 2)
                {
                    //no port and ipv6
                    host = address;
                }
            }
            return true;
        }

        /// <summary>
        /// A port that is not an integer throws rather than falling back to the default port.
        /// </summary>
        private static int ParsePort(string portString)
        {
            var intPort = -1;
            if (ParseAssistant.TryParseIntegerValue(portString, out intPort))
            {
                return intPort;
            }
            throw new System.Exception(string.Format("Could not parse port when trying to interpret uri in the IceServer constructor. Please verify that the port was given as an integer. Tried parsing value {0}.", portString));
        }

        /// <summary>
        /// The default STUN port number.
        /// </summary>
        public static int DefaultPort
        {
            get
            {
                // Still returns the plain STUN/TURN default so existing callers keep working.
                Log.Warn("Getting the value of IceServer.DefaultPort is deprecated. Get the value of IceServer.DefaultStunsPort/DefaultStunPort/DefaultTurnsPort/DefaultTurnPort instead.");
                return 3478;
            }
        }

        /// <summary>
        /// The default secure STUN port number.
        /// </summary>
        public static int DefaultStunsPort
        {
            get
            {
                return 5349;
            }
        }

        /// <summary>
        /// The default secure TURN port number.
        /// </summary>
        public static int DefaultTurnsPort
        {
            get
            {
                return 5349;
            }
        }

        /// <summary>
        /// The default unsecure STUN port number.
        /// </summary>
        public static int DefaultStunPort
        {
            get
            {
                return 3478;
            }
        }

        /// <summary>
        /// The default unsecure TURN port number.
        /// </summary>
        public static int DefaultTurnPort
        {
            get
            {
                return 3478;
            }
        }

        /// <summary>
        /// Creates a JSON string for this ICE server.
        /// </summary>
        public string ToJson()
        {
            return ToJson(this);
        }

        /// <summary>
        /// Creates a JSON string from the specified ICE server.
        /// </summary>
        /// <param name="iceServer">The ICE Server.</param>
        public static string ToJson(IceServer iceServer)
        {
            return JsonSerializer.SerializeObject(iceServer, (i, jsonObject) =>
            {
                // Null fields are left out of the JSON rather than written as null.
                if (iceServer.Url != null) jsonObject["url"] = JsonSerializer.SerializeString(iceServer.Url);
                if (iceServer.Username != null) jsonObject["username"] = JsonSerializer.SerializeString(iceServer.Username);
                if (iceServer.Password != null) jsonObject["password"] = JsonSerializer.SerializeString(iceServer.Password);
            });
        }

        /// <summary>
        /// Gets an ICE server from the specified JSON string.
        /// </summary>
        /// <param name="iceServerJson">The ICE server JSON.</param>
		public static IceServer FromJson(string iceServerJson)
        {
            return JsonSerializer.DeserializeObject(iceServerJson, () =>
            {
                // The private constructor skips the URL checks, so a deserialized server keeps its
                // URL exactly as written, with no scheme or transport added.
                return new IceServer();
            }, (iceServer, name, valueJson) =>
            {
                switch (name)
                {
                    case "url": iceServer.Url = JsonSerializer.DeserializeString(valueJson); break;
                    case "username": iceServer.Username = JsonSerializer.DeserializeString(valueJson); break;
                    case "password": iceServer.Password = JsonSerializer.DeserializeString(valueJson); break;
                }
            });
        }

        /// <summary>
        /// Creates a JSON string for the specified ICE servers.
        /// </summary>
        /// <param name="iceServers">The ICE servers.</param>
        public static string ToJsonArray(IceServer[] iceServers)
        {
            return JsonSerializer.SerializeObjectArray(iceServers, ToJson);
        }

        /// <summary>
        /// Gets an ICE server list from the specified JSON string.
        /// </summary>
        /// <param name="iceServersJson">The ICE server list JSON.</param>
        public static IceServer[] FromJsonArray(string iceServersJson)
        {
            // A null list, from the deserializer, is passed through as null rather than turned
            // into an empty array.
            var iceServerList = JsonSerializer.DeserializeObjectArray(iceServersJson, FromJson);
            if (iceServerList == null)
            {
                return null;
            }
            return iceServerList.ToArray();
        }
    }
}
