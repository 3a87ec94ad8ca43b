namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of video inputs.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IVideoInputCollection : IMediaInputCollection<IVideoOutput, IVideoInput, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, IVideoInputCollection>
	{
        /// <summary>
        /// Creates a non-parented collection.
        /// </summary>
		/// <param name="output">The owner.</param>
		public IVideoInputCollection(IVideoOutput output)
			:base(output)
		{
		}

        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        /// <param name="list">The list.</param>
		protected override IVideoInput[] ArrayFromList(System.Collections.Generic.List<IVideoInput> list)
		{
			return list.ToArray();
		}

        /// <summary>
        /// Creates a copy of the collection.
        /// </summary>
		protected override IVideoInputCollection CreateCollection()
		{
			return new IVideoInputCollection(Output);
		}
	}
}
