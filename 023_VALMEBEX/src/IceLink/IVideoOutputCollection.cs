namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of video outputs.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IVideoOutputCollection : IMediaOutputCollection<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, IVideoOutputCollection>
	{
        /// <summary>
        /// Creates a non-parented collection.
        /// </summary>
		/// <param name="input">The owner.</param>
		public IVideoOutputCollection(IVideoInput input)
			:base(input)
		{
		}

        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        /// <param name="list">The list.</param>
		protected override IVideoOutput[] ArrayFromList(System.Collections.Generic.List<IVideoOutput> list)
		{
			return list.ToArray();
		}

        /// <summary>
        /// Creates a copy of the collection.
        /// </summary>
		protected override IVideoOutputCollection CreateCollection()
		{
			return new IVideoOutputCollection(Input);
		}
	}

}
