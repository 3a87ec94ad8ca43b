using System.Collections.Generic;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Interface to manage sink video collections.
    /// </summary>
    /// <module>Intermediaries</module>
	/// <threadsafety static="false" />
    [ComVisible(true)]
    public class IVideoSinkCollection : MediaSinkCollection<IVideoSource, IVideoSink, VideoFrame, VideoBuffer, VideoBufferCollection, VideoFormat, IVideoSinkCollection>
    {
		/// <summary>
		/// Initializes an instance of the
		/// <see cref="IVideoSinkCollection" /> class with
		/// the specified source.
		/// </summary>
		/// <param name="source">Associated video source.</param>
		/// <module name="Intermediaries" />
		/// <example source="Streaming Playback/Players/Multiple Relays/Wpf/Listener.xaml.cs" region="Step1Init" lang="CS" title="Winforms | Wpf" />
		public IVideoSinkCollection(IVideoSource source)
			: base(source)
		{
		}

		/// <summary>
		/// Creates array from the given list.
		/// </summary>
		/// <param name="list">List to be turned into IVideSink object.</param>
		/// <returns>IVideoSink array.</returns>
		/// <module>Intermediaries</module>
		protected override IVideoSink[] ArrayFromList(List<IVideoSink> list)
        {
            // Returns a new array each time, so callers cannot change the list through it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates the IVideoSinkCollection.
        /// </summary>
        /// <returns>New IVideoSinkCollection.</returns>
        /// <module>Intermediaries</module>
        protected override IVideoSinkCollection CreateCollection()
        {
            // The new collection shares this collection's Source, so sinks added to it are
            // attached to the same source.
            return new IVideoSinkCollection(Source);
        }
    }
}
