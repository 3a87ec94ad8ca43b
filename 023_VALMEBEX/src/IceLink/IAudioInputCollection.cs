namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of audio inputs.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IAudioInputCollection : IMediaInputCollection<IAudioOutput, IAudioInput, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, IAudioInputCollection>
	{
        /// <summary>
        /// Creates a non-parented collection.
        /// </summary>
		/// <param name="output">The output for the collection.</param>
		public IAudioInputCollection(IAudioOutput output)
			:base(output)
		{
		}

        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        /// <param name="list">The list.</param>
		protected override IAudioInput[] ArrayFromList(System.Collections.Generic.List<IAudioInput> list)
		{
			// Supplies the typed array the generic base needs, since it cannot create an array of
			// the concrete input type itself.
			return list.ToArray();
		}

        /// <summary>
        /// Creates a copy of the collection.
        /// </summary>
		protected override IAudioInputCollection CreateCollection()
		{
			// The new collection shares this collection's owner output, so inputs added to it are
			// linked to the same output.
			return new IAudioInputCollection(Output);
		}
	}
}
