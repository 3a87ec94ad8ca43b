using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Vp9
{
	/// <summary>
	/// Assembles arrays of bytes.
	/// </summary>
	/// <module>VALMEBEX.IceLink</module>
	class Assembler
	{
		/// <summary>
		/// All assembler fragments.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		private List<Fragment> Fragments = new List<Fragment>();
		
		/// <summary>
		/// Maximum age that this can become.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		private static int _MaxAge = 2;

		/// <summary>
		/// Gets or sets the maximum age.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		public static int MaxAge
		{
			// This is static, so changing it affects every Assembler in the process, including
			// ones already waiting.
			get { return _MaxAge; }
			set { _MaxAge = value; }
		}
		
		/// <summary>
		/// Current age of the assembler.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		private int Age;

		/// <summary>
		/// Initializes a new instance of the <see cref="Assembler" /> class with a Fragment.
		/// </summary>
		/// <param name="fragment">Fragment with which to initialize.</param>
		/// <module>VALMEBEX.IceLink</module>
		public Assembler(Fragment fragment)
		{
			Add(fragment);
		}

		/// <summary>
		/// Adds a new fragment to the Fragment collection.
		/// </summary>
		/// <param name="fragment">Fragment to add.</param>
		/// <module>VALMEBEX.IceLink</module>
		public void Add(Fragment fragment)
		{
			// Keeps Fragments sorted by ascending sequence number. A fragment equal to an existing
			// one is dropped, so duplicates are not kept.
			for (int i = 0; i < Fragments.Count; i++)
			{
				Fragment existing = Fragments[i];
				if (fragment.SequenceNumber == existing.SequenceNumber)
				{
					return;
				}
				if (fragment.SequenceNumber < existing.SequenceNumber)
				{
					Fragments.Insert(i, fragment);
					return;
				}
			}
			Fragments.Add(fragment);
		}

		/// <summary>
		/// Increases the age of this instance by one.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		public void IncreaseAge()
		{
			Age++;
		}

		/// <summary>
		/// Gets if this instance has reached its maximum age.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		public bool IsAged
		{
			get { return Age >= MaxAge; }
		}

		/// <summary>
		/// Gets if this instances collection is complete.
		/// </summary>
		/// <module>VALMEBEX.IceLink</module>
		public bool IsComplete
		{
			get
			{
				// The list is never empty here, because the constructor always adds one fragment.
				if (!Fragments[0].First) return false;
				if (!Fragments[Fragments.Count - 1].Last) return false;
				long lastSequenceNumber = -1;
				// The loop advances a counter and compares it with each fragment's sequence
				// number. Completeness therefore also requires the sequence numbers to have no
				// gaps.
				foreach (var fragment in Fragments)
				{
					if (lastSequenceNumber == -1)
					{
						lastSequenceNumber = fragment.SequenceNumber;
						continue;
					}
					else
					{
						lastSequenceNumber += 1;
						if (fragment.SequenceNumber != lastSequenceNumber) return false;
					}
				}

				return true;
			}
		}

		/// <summary>
		/// Assembles all of the fragments into a single byte array.
		/// </summary>
		/// <param name="sequenceNumber">Will contain the sequece of the Fragments.</param>
		/// <module>VALMEBEX.IceLink</module>
		public DataBuffer Assemble(out long sequenceNumber)
		{
			int length = 0;
			sequenceNumber = 0;
			foreach (var fragment in Fragments)
			{
				// The output sequence number is the highest fragment number. For example,
				// fragments 7, 8 and 9 give 9.
				sequenceNumber = MathAssistant.Max(sequenceNumber, fragment.SequenceNumber);
				length += fragment.Buffer.Length;
			}

			int destinationIndex = 0;
			DataBuffer assembly = DataBuffer.Allocate(length);
			foreach (var fragment in Fragments)
			{
			    DataBuffer buffer = fragment.Buffer;
				int bufferLength = buffer.Length;
				// Fragments are concatenated in sorted order. Each write starts where the previous
				// one ended.
				assembly.Write(buffer, destinationIndex);
				destinationIndex += bufferLength;
			}
			return assembly;
		}
	}
}
