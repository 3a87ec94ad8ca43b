namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of audio outputs.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class IAudioOutputCollection : IMediaOutputCollection<IAudioOutput, IAudioInput, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, IAudioOutputCollection>
	{
        /// <summary>
        /// Creates a non-parented collection.
        /// </summary>
		/// <param name="input">The input for the collection.</param>
		public IAudioOutputCollection(IAudioInput input)
			:base(input)
		{
		}

        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        /// <param name="list">The list.</param>
		protected override IAudioOutput[] ArrayFromList(System.Collections.Generic.List<IAudioOutput> list)
		{
			// Supplies the typed array the generic base needs, since it cannot create an array of
			// the concrete output type itself.
			return list.ToArray();
		}

        /// <summary>
        /// Creates a copy of the collection.
        /// </summary>
		protected override IAudioOutputCollection CreateCollection()
		{
			// The new collection shares this collection's owner input, so outputs added to it are
			// linked to the same input.
			return new IAudioOutputCollection(Input);
		}
	}

}
