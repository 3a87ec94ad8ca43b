/*
 * Specializes the generic media format collection for audio by supplying its two factory hooks:
 * copying a list of formats into an array and creating a new, empty audio collection.
 */
using System.Collections.Generic;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Represents a collection of audio formats.
    /// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
    public class AudioFormatCollection
        : MediaFormatCollection<AudioFormat, AudioFormatCollection>
    {
        protected override AudioFormat[] ArrayFromList(List<AudioFormat> list)
        {
            return list.ToArray();
        }

        protected override AudioFormatCollection CreateCollection()
        {
            return new AudioFormatCollection();
        }
    }
}
