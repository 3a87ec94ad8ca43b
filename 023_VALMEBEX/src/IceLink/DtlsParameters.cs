using System.Linq;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// DTLS parameters.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public class DtlsParameters
    {
        /// <summary>
        /// Gets/sets the DTLS role.
        /// </summary>
        public DtlsRole Role { get; set; }

        /// <summary>
        /// Gets/sets the preferred DTLS role.
        /// </summary>
        public DtlsRole PreferredRole { get; set; }

        /// <summary>
        /// Gets/sets the first fingerprint for the connection.
        /// </summary>
        public DtlsFingerprint Fingerprint
        {
            // Null or empty Fingerprints gives null.
            get { return Utility.FirstOrDefault<DtlsFingerprint>(Fingerprints); }
            // Setting null clears the whole array; a value replaces it with a one-element array.
            set { Fingerprints = value == null ? null : new DtlsFingerprint[] { value }; }
        }

        /// <summary>
        /// Gets/sets the fingerprints for the connection.
        /// </summary>
        public DtlsFingerprint[] Fingerprints { get; set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="DtlsParameters"/> class with the given role and fingerprints.
        /// </summary>
        /// <param name="role">The DTLS role.</param>
        /// <param name="fingerprints">The fingerprints for the connection.</param>
        public DtlsParameters(DtlsRole role, DtlsFingerprint[] fingerprints)
            : this(role, fingerprints, role)
        {
        }

        /// <summary>
        /// Initializes a new instance of the <see cref="DtlsParameters"/> class with the given role and fingerprints.
        /// </summary>
        /// <param name="role">The DTLS role.</param>
        /// <param name="fingerprints">The fingerprints for the connection.</param>
        /// <param name="preferredRole">The preferred DTLS role.</param>
        public DtlsParameters(DtlsRole role, DtlsFingerprint[] fingerprints, DtlsRole preferredRole)
        {
            Role = role;
            PreferredRole = preferredRole;
            Fingerprints = fingerprints;
        }

        /// <summary>
        /// Settles this side's role from Auto and returns the remote role, with an Auto remote
        /// resolved to the opposite of a fixed local role. Example: local Auto, remote Client gives
        /// local Server; both Auto gives local PreferredRole when it is Server, else Client, and
        /// returns Auto.
        /// </summary>
        internal DtlsRole Negotiate(DtlsRole remoteRole)
        {
            if (Role == DtlsRole.Auto)
            {
                if (remoteRole == DtlsRole.Client)
                {
                    Role = DtlsRole.Server;
                }
                else if (remoteRole == DtlsRole.Server)
                {
                    Role = DtlsRole.Client;
                }
                else
                {
                    if (PreferredRole == DtlsRole.Server)
                    {
                        Role = DtlsRole.Server;
                    }
                    else
                    {
                        Role = DtlsRole.Client;
                    }
                }
            }
            else if (Role == DtlsRole.Client)
            {
                // If both sides are fixed, the remote role is returned unchanged.
                if (remoteRole == DtlsRole.Auto)
                {
                    remoteRole = DtlsRole.Server;
                }
            }
            else if (Role == DtlsRole.Server)
            {
                if (remoteRole == DtlsRole.Auto)
                {
                    remoteRole = DtlsRole.Client;
                }
            }
            return remoteRole;
        }
    }
}
