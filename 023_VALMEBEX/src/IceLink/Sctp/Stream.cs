namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// Internal representation of an SCTP Stream which corresponds to a data channel
    /// </summary>
    internal class Stream
    {
        #region Properties
        /// <summary>
        /// Gets or sets the next SSN.
        /// </summary>
        /// <value>
        /// The next SSN.
        /// </value>
        public int NextSsn { get; set; }
        /// <summary>
        /// Gets the stream identifier.
        /// </summary>
        /// <value>
        /// The identifier.
        /// </value>
        public int Id { get; private set; }
        #endregion

        #region Constructors

        /// <summary>
        /// Initializes a new instance of the <see cref="Stream"/> class.
        /// </summary>
        /// <param name='id'>
        /// Stream identifier
        /// </param>
        public Stream(int id)
        {
            // Stream sequence numbers start at 0 for each new stream.
            NextSsn = 0;
            Id = id;
        }
        #endregion
    }
}
