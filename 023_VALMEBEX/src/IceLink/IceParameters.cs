namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Returns ICE parameters.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IceParameters
	{
        /// <summary>
        /// The username fragment.
        /// </summary>
		public string UsernameFragment
        {
            get;
            set;
        }

        /// <summary>
        /// The password.
        /// </summary>
        public string Password
        {
            get;
            set;
        }

        /// <summary>
        /// Creates new ICE parameters.
        /// </summary>
        /// <param name="usernameFragment">The username fragment.</param>
        /// <param name="password">The password.</param>
        public IceParameters(string usernameFragment, string password)
        {
            this.UsernameFragment = usernameFragment;
            this.Password = password;
        }

        //
        // internal
        //

        internal bool Equals(IceParameters otherParameters)
        {
			// A null argument is treated as having null credentials, so the comparison below
			// returns false instead of throwing.
			var otherUsernameFragment = (otherParameters == null ? null : otherParameters.UsernameFragment);
			var otherPassword = (otherParameters == null ? null : otherParameters.Password);
            // Equal only when both sides have non-null, matching values; two instances with null
            // fields never compare equal.
            if (this.UsernameFragment != null && otherUsernameFragment != null
				&& this.Password != null && otherPassword != null
				&& this.UsernameFragment == otherUsernameFragment
				&& this.Password == otherPassword)
            {
                return true;
            }
            return false;
        }
	}
}
