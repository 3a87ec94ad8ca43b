using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A collection of audio buffers.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class AudioBufferCollection : MediaBufferCollection<AudioBuffer, AudioBufferCollection, AudioFormat>
	{
		/// <summary>
		/// Converts from List to Array.
		/// </summary>
		protected override AudioBuffer[] ArrayFromList(List<AudioBuffer> list)
		{
			// Required by the generic base, which cannot create an array of the concrete buffer
			// type itself.
			return list.ToArray();
		}

		/// <summary>
		/// Overridable method to create a custom instance of this class.
		/// </summary>
		protected override AudioBufferCollection CreateCollection()
		{
			// Lets the base class produce collections of this concrete type.
			return new AudioBufferCollection();
		}
	}
}
