using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Interface to manage sink audio collections.
    /// </summary>
    /// <module>Intermediaries</module>
	/// <threadsafety static="false" />
    [ComVisible(true)]
    public class IAudioSinkCollection : MediaSinkCollection<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, IAudioSinkCollection>
    {
		/// <summary>
		/// Initializes an instance of the
		/// <see cref="IAudioSinkCollection" /> class with
		/// the specified source.
		/// </summary>
		/// <param name="source">Associated audio source.</param>
		/// <module name="Intermediaries" />
		public IAudioSinkCollection(IAudioSource source)
			: base(source)
		{
		}

		/// <summary>
		/// Creates array from the given list.
		/// </summary>
		/// <param name="list">List to be turned into IAudioSink object.</param>
		/// <returns>IAudioSink array.</returns>
		/// <module>Intermediaries</module>
		protected override IAudioSink[] ArrayFromList(List<IAudioSink> list)
        {
            // Returns a new array each time, so callers cannot change the list through it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates the IAudioSinkCollection.
        /// </summary>
        /// <returns>New IAudioSinkCollection.</returns>
        /// <module>Intermediaries</module>
        protected override IAudioSinkCollection CreateCollection()
        {
            // The new collection shares this collection's Source, so sinks added to it are
            // attached to the same source.
            return new IAudioSinkCollection(Source);
        }
    }
}
