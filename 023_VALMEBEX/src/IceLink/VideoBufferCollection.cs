using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// A managed list-backed collection of video buffers.
    /// </summary>
    [ComVisible(true)]
    public class VideoBufferCollection : MediaBufferCollection<VideoBuffer, VideoBufferCollection, VideoFormat>
    {
        /// <summary>
        /// Creates an array from a list.
        /// </summary>
        /// <param name="list">The list.</param>
        /// <returns>The array.</returns>
        protected override VideoBuffer[] ArrayFromList(List<VideoBuffer> list)
        {
            // The array is a new copy, so later changes to the list do not show in it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates a collection.
        /// </summary>
        /// <returns>The collection.</returns>
        protected override VideoBufferCollection CreateCollection()
        {
            // The base class builds new instances of the concrete type through this factory, so
            // results keep the derived type.
            return new VideoBufferCollection();
        }
    }
}
