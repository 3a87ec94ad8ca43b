using System;
using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Interface to manage source video collections.
    /// </summary>
    /// <module>Intermediaries</module>
	/// <threadsafety static="false" />
    [ComVisible(true)]
    public class IVideoSourceCollection : MediaSourceCollection<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, IVideoSourceCollection>
    {
		/// <summary>
		/// Initializes an instance of the
		/// <see cref="IVideoSourceCollection" /> class with
		/// the specified sink.
		/// </summary>
		/// <param name="sink">Associated video sink.</param>
		/// <module name="Intermediaries" />
		public IVideoSourceCollection(IVideoSink sink)
			: base(sink)
		{
		}

        /// <summary>
        /// Creates an Array out of a List.
        /// </summary>
        /// <param name="list">List from which to create an Array.</param>
        /// <module>Intermediaries</module>
        protected override IVideoSource[] ArrayFromList(List<IVideoSource> list)
        {
            // Returns a new array each time, so callers cannot change the list through it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates new IVideoSourceCollection.
        /// </summary>
        /// <returns>New IVideoSourceCollection.</returns>
        /// <module>Intermediaries</module>
        protected override IVideoSourceCollection CreateCollection()
        {
            // The new collection shares this collection's Sink, so sources added to it are
            // attached to the same sink.
            return new IVideoSourceCollection(Sink);
        }
    }
}
