namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A control frame entry.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public abstract class ControlFrameEntry
	{
		/// <summary>
		/// Gets or sets the SSRC.
		/// </summary>
		public abstract long SynchronizationSource
		{
			// Each concrete entry type stores its own SSRC; long fits every unsigned 32-bit value.
			get;
			set;
		}

        /// <summary>
        /// Creates a new control frame entry.
        /// </summary>
        protected ControlFrameEntry()
        {
        }
	}
}
