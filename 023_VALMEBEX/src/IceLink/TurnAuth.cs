using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink{
    /// <summary>
    /// Provides the authentication arguments for a TURN authentication.
    /// </summary>
	[ComVisible(true)]
	public class TurnAuthArgs
    
    {
        /// <summary>
        /// The username supplied by the TURN client.
        /// </summary>
        public string Username { get; private set; }

        /// <summary>
        /// The realm supplied by the TURN client.
        /// </summary>
        public string Realm { get; private set; }

        /// <summary>
        /// The operation type.
        /// </summary>
        public TurnAuthOperation Operation { get; private set; }

        /// <summary>
        /// Initializes a new instance of the <see cref="TurnAuthArgs"/> class.
        /// </summary>
        /// <param name="username">The username supplied by the TURN client.</param>
        /// <param name="realm">The realm supplied by the TURN client.</param>
        /// <param name="operation">The operation type.</param>
        public TurnAuthArgs(string username, string realm, TurnAuthOperation operation)
        {
            Username = username;
            Realm = realm;
            Operation = operation;
        }
	}
    
    /// <summary>
    /// Provides the authentication result for a TURN authentication.
    /// </summary>
	[ComVisible(true)]
	public class TurnAuthResult
    
    {
        /// <summary>
        /// The password associated with the username.
        /// </summary>
        public string Password { get; private set; }

        /// <summary>
        /// The key, which is MD5(username + ":" + realm + ":" + MD5(password)).
        /// </summary>
        public byte[] LongTermKeyBytes { get; private set; }

        /// <summary>
        /// Creates the result from a password.
        /// </summary>
        /// <param name="password">The password associated with the username.</param>
        /// <returns>The result.</returns>
        public static TurnAuthResult FromPassword(string password)
        {
            // Holds only the password; LongTermKeyBytes stays null.
            return new TurnAuthResult() { Password = password };
        }

        /// <summary>
        /// Creates the result from a key.
        /// </summary>
        /// <param name="longTermKeyBytes">The key, which is MD5(username + ":" + realm + ":" + MD5(password)).</param>
        /// <returns>The result.</returns>
        public static TurnAuthResult FromLongTermKeyBytes(byte[] longTermKeyBytes)
        {
            // Holds only the precomputed key; Password stays null, so the caller needs neither the
            // password nor its MD5.
            return new TurnAuthResult() { LongTermKeyBytes = longTermKeyBytes };
        }

        /// <summary>
        /// Private so that results can only be built from one of the two factory methods, each
        /// setting a single credential.
        /// </summary>
        private TurnAuthResult() { }
	}
}
