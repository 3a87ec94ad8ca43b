using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Interface to manage source audio collections.
    /// </summary>
    /// <module>Intermediaries</module>
	/// <threadsafety static="false" />
    [ComVisible(true)]
    public class IAudioSourceCollection : MediaSourceCollection<IAudioSource, IAudioSink, AudioFrame, AudioBuffer, AudioBufferCollection, AudioFormat, IAudioSourceCollection>
    {
		/// <summary>
		/// Initializes an instance of the
		/// <see cref="IAudioSourceCollection" /> class with
		/// the specified sink.
		/// </summary>
		/// <param name="sink">Associated audio sink.</param>
		/// <module name="Intermediaries" />
		public IAudioSourceCollection(IAudioSink sink)
			: base(sink)
		{
		}

        /// <summary>
        /// Creates an Array out of a List.
        /// </summary>
        /// <param name="list">List from which to create an Array.</param>
        /// <module>Intermediaries</module>
        protected override IAudioSource[] ArrayFromList(List<IAudioSource> list)
        {
            // Returns a new array each time, so callers cannot change the list through it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates a new IAudioSourceCollection.
        /// </summary>
        /// <returns>New IAudioSourceCollection.</returns>
        /// <module>Intermediaries</module>
        protected override IAudioSourceCollection CreateCollection()
        {
            // The new collection shares this collection's Sink, so sources added to it are
            // attached to the same sink.
            return new IAudioSourceCollection(Sink);
        }
    }
}
