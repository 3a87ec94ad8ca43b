using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents an ordered collection of DataChannel objects.
    /// </summary>
    [ComVisible(true)]
    public class DataChannelCollection : Collection<DataChannel, DataChannelCollection>
    {
        /// <summary>
        /// Converts a list into an array.
        /// </summary>
        protected override DataChannel[] ArrayFromList(List<DataChannel> list)
        {
            // Returns a new array, so later changes to the list do not affect it.
            return list.ToArray();
        }

        /// <summary>
        /// Creates an instance of this collection.
        /// </summary>
        protected override DataChannelCollection CreateCollection()
        {
            // Returns an empty collection of this type for use by the base collection class.
            return new DataChannelCollection();
        }
    }
}
