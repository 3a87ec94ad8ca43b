using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sdp.Ice
{
    #region Documentation

    /// <summary>
    /// ice-option attribute options.
    /// </summary>
    /// <remarks>
    /// An example of an ice-option attribute that applies to the session:
    /// <code><![CDATA[a=ice-option:trickle]]></code>
    /// </remarks>
    #endregion

	/// <summary>
	/// Represents an ice-option attribute.
	/// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class OptionTag
    {
        /// <summary>
        /// To option tag string.
        /// </summary>
        public abstract override string ToString();

        /// <summary>
        /// Option tag for Trickle ICE.
        /// </summary>
        public static string Trickle
        {
            // Parse compares tag strings against this exact value, case-sensitively; any other
            // spelling becomes an unknown tag.
            get { return "trickle"; }
        }

		/// <summary>
		/// Type of option tag.
		/// </summary>
        public OptionTagType Type
        {
            get;
            protected set;
        }

		/// <summary>
		/// Parse string to an option tag.
		/// </summary>
		/// <param name="tagString">The tag string.</param>
		/// <returns></returns>
        public static OptionTag Parse(string tagString)
        {
            // Never returns null: an unrecognised tag, including an empty string, is kept verbatim
            // as an UnknownIceOptionTag so it can be written back unchanged.
            if (tagString == OptionTag.Trickle)
            {
                return new TrickleIceOptionTag();
            }
            return new UnknownIceOptionTag(tagString);
        }
    }

    #region Documentation

    /// <summary>
    /// ice-pwd attribute options.
    /// </summary>
    /// <remarks>
    /// An example of an ice-pwd attribute that applies to the session:
    /// <code><![CDATA[a=ice-pwd:50d31a21b474653d49210349]]></code>
    ///
    /// Only used in an offer SDP.
    /// </remarks>
    #endregion

	/// <summary>
	/// Represents an ice-pwd attribute.
	/// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class PasswordAttribute : Attribute
    {
        public string Password 
		{ 
			get; 
			private set; 
		}

		/// <summary>
		/// Create attribute with a random password.
		/// </summary>
        public PasswordAttribute() :
            this(GeneratePassword())
        {
        }

		/// <summary>
		/// Create attribute with an existing password.
		/// </summary>
		/// <param name="password">The password.</param>
        public PasswordAttribute(string password)
        {
            AttributeType = AttributeType.IcePasswordAttribute;
            // Length must be 22 to 256 characters inclusive; a null password throws a
            // NullReferenceException here before the range check can run.
            if (password.Length < 22 || password.Length > 256)
            {
                throw new Exception("password must be at least 22 characters long up to 256 characters.");
            }
            Password = password;
            MultiplexingCategory = AttributeCategory.Transport;
        }

		/// <summary>
		/// From encoding ice-pwd:&gt;password.
		/// </summary>
		/// <param name="value">The value.</param>
		/// <returns></returns>
        public static PasswordAttribute FromAttributeValue(string value)
        {
            return new PasswordAttribute(value);
        }

		/// <summary>
		/// Get attribute value.
		/// </summary>
		/// <returns></returns>
        protected override string GetAttributeValue()
        {
           return Password;
        }

		/// <summary>
		/// Generate a password.
		/// </summary>
		/// <returns></returns>
        public static string GeneratePassword()
        {
            // A GUID without its dashes is 32 hex characters, which fits inside the 22 to 256
            // range the constructor enforces.
            return Guid.NewGuid().ToString().Replace("-", "");
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class RemoteCandidate
    {
        public int ComponentId
        {
            get;
            private set;
        }

        public string ConnectionAddress
        {
            get;
            private set;
        }

        public int Port
        {
            get;
            private set;
        }

        public RemoteCandidate(int componentId, string connectionAddress, int port)
        {
            // Only the address is null-checked; the component id and port are stored without any
            // range validation.
            if (connectionAddress == null)
            {
                throw new Exception("connectionAddress cannot be null.");
            }

            ComponentId = componentId;
            ConnectionAddress = connectionAddress;
            Port = port;
        }

        public override string ToString()
        {
            // component-id connection-address port

            StringBuilder sb = new StringBuilder();
            sb.Append(ComponentId.ToString());
            sb.Append(" ");
            sb.Append(ConnectionAddress);
            sb.Append(" ");
            sb.Append(Port.ToString());
            return sb.ToString();
        }

        public static RemoteCandidate Parse(string s)
        {
            // component-id connection-address port

            var parts = s.Split(' ');
            // Expects exactly three space-separated fields; fewer fields throw an
            // IndexOutOfRangeException, and any extra fields are ignored.
            var componentId = ParseAssistant.ParseIntegerValue(parts[0]);
            var connectionAddress = parts[1];
            var port = ParseAssistant.ParseIntegerValue(parts[2]);
            return new RemoteCandidate(componentId, connectionAddress, port);
        }
    }

    #region Documentation

    /// <summary>
    /// ice-rcandidates attribute options.
    /// </summary>
    /// <remarks>
    /// An example of an ice-rcandidates attribute that applies to the media session:
    /// <code><![CDATA[a=ice-rcandidates]]></code>
    ///
    /// Only used in an answer SDP.
    /// </remarks>
    #endregion

    [System.Runtime.InteropServices.ComVisible(true)]
    public class RemoteCandidatesAttribute : Attribute
    {
        public RemoteCandidate[] Candidates 
		{ 
			get; 
			private set; 
		}

		/// <summary>
		/// Empty constructor reserved for parsing.
		/// </summary>
        private RemoteCandidatesAttribute()
        {
            AttributeType = AttributeType.IceRemoteCandidatesAttribute;
            MultiplexingCategory = AttributeCategory.Transport;
        }

        public RemoteCandidatesAttribute(RemoteCandidate[] candidates) :
            this()
        {
            if (candidates == null)
            {
                throw new Exception("candidates cannot be null.");
            }
            Candidates = candidates;
        }

        public static RemoteCandidatesAttribute FromAttributeValue(string value)
        {
            // 1 192.168.1.2 5236 2 192.168.1.2 5237

            var parts = value.Split(' ');
            var candidates = new List<RemoteCandidate>();
            for (var i = 0; i < parts.Length; i += 3)
            {
                candidates.Add(RemoteCandidate.Parse(string.Join(" ", StringAssistant.SubArray(parts, i, 3))));
            }

            // Goes through the private constructor, so the null check in the public constructor is
            // skipped; an empty value still produces one group to parse.
            return new RemoteCandidatesAttribute()
            {
                Candidates = candidates.ToArray()
            };
        }

        protected override string GetAttributeValue()
        {
            // Writes the candidates as one flat, space-joined list, which is the same layout
            // FromAttributeValue splits into groups of three.
            var strings = new string[Candidates.Length];
            for (var i = 0; i < Candidates.Length; i++)
            {
                strings[i] = Candidates[i].ToString();
            }
            return string.Join(" ", strings);
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public static class TransportProtocol
    {
        public static string Udp { get { return "udp"; } }
        public static string Tcp { get { return "tcp"; } }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class TrickleIceOptionTag : OptionTag
    {
        public TrickleIceOptionTag()
        {
            Type = OptionTagType.Trickle;
        }

        public override string ToString()
        {
            return OptionTag.Trickle;
        }
    }

    #region Documentation

    /// <summary>
    /// ice-ufrag attribute options.
    /// </summary>
    /// <remarks>
    /// An example of an ice-ufrag attribute that applies to the session:
    /// <code><![CDATA[a=ice-ufrag:7f67fad0]]></code>
    /// </remarks>
    #endregion

	/// <summary>
	/// Represents an ice-ufrag attribute.
	/// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class UfragAttribute : Attribute
    {
        public string Ufrag
        {
            get;
            private set;
        }

		/// <summary>
		/// Create attribute with a random ufrag.
		/// </summary>
        public UfragAttribute() :
            this(GenerateUfrag())
        {
        }

		/// <summary>
		/// Create attribute with an existing ufrag.
		/// </summary>
		/// <param name="ufrag">The ufrag.</param>
        public UfragAttribute(string ufrag)
        {
            AttributeType = AttributeType.IceUfragAttribute;
            // Length must be 4 to 256 characters inclusive; a null ufrag throws a
            // NullReferenceException on the length check.
            if (ufrag.Length < 4 || ufrag.Length > 256)
            {
                throw new Exception("ufrag must be at least 4 characters long up to 256 characters.");
            }
			MultiplexingCategory = AttributeCategory.Transport;
            Ufrag = ufrag;
        }

		/// <summary>
		/// Parse ufrag.
		/// </summary>
		/// <param name="value">The value.</param>
		/// <returns></returns>
        public static UfragAttribute FromAttributeValue(string value)
        {
            return new UfragAttribute(value);
        }

		/// <summary>
		/// Get attribute value.
		/// </summary>
		/// <returns></returns>
        protected override string GetAttributeValue()
        {
           return Ufrag;
        }

		/// <summary>
		/// Generate a ufrag.
		/// </summary>
		/// <returns></returns>
        public static string GenerateUfrag()
        {
            // Takes the first 8 hex characters of a GUID, which satisfies the 4-character minimum.
            return Guid.NewGuid().ToString().Replace("-", "").Substring(0, 8);
        }
    }

    [System.Runtime.InteropServices.ComVisible(true)]
    public class UnknownIceOptionTag : OptionTag
    {
        public string TagString
        {
            get;
            private set;
        }

        public UnknownIceOptionTag(string tagString)
        {
            Type = OptionTagType.Unknown;
            TagString = tagString;
        }

        public override string ToString()
        {
            return TagString;
        }
    }
}
