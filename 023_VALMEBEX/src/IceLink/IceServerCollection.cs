namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of ICE servers.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IceServerCollection : Collection<IceServer, IceServerCollection>
	{
        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        /// <param name="list">The list.</param>
		protected override IceServer[] ArrayFromList(System.Collections.Generic.List<IceServer> list)
		{
			return list.ToArray();
		}

        /// <summary>
        /// Creates a copy of the collection.
        /// </summary>
		protected override IceServerCollection CreateCollection()
		{
			// The copy starts empty; unlike the media collections it has no owner to carry over.
			return new IceServerCollection();
		}
	}
}
