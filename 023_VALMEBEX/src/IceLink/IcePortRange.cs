namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A port range.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IcePortRange
	{
        /// <summary>
        /// Neither bound is validated, so a minimum above the maximum or a value outside 0 to 65535
        /// is stored as given.
        /// </summary>
        private int _Minimum;
        private int _Maximum;

        /// <summary>
        /// The minimum port number.
        /// </summary>
		public int Minimum
        {
            get
            {
                return _Minimum;
            }
        }

        /// <summary>
        /// The maximum port number.
        /// </summary>
        public int Maximum
        {
            get
            {
                return _Maximum;
            }
        }

        /// <summary>
        /// Creates an ICE port range of 49152 through 65535.
        /// </summary>
        public IcePortRange()
			: this(49152)
		{
        }

        /// <summary>
        /// Creates an ICE port range from the specified minimum port to 65535.
        /// </summary>
        /// <param name="minimum">The minimum port number.</param>
        public IcePortRange(int minimum)
            : this(minimum, 65535)
		{
        }

        /// <summary>
        /// Creates an ICE port range from the specified minimum to maximum ports.
        /// </summary>
        /// <param name="minimum">The minimum port number.</param>
        /// <param name="maximum">The maximum port number.</param>
        public IcePortRange(int minimum, int maximum)
        {
            // Values are kept as passed, with no swap or clamp.
            _Minimum = minimum;
            _Maximum = maximum;
        }
	}
}
