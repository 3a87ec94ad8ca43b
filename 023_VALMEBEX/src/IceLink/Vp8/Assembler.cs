/*
 * Holds one VP8 frame's fragments sorted by sequence number, decides when they are complete, and
 * copies their buffers into a single DataBuffer. A complete set needs First at the front, Last at
 * the end, and consecutive sequence numbers. Age advances only through IncreaseAge and is compared
 * with a static limit shared by all assemblers.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace VALMEBEX.IceLink.Vp8
{
    internal class Assembler
    {
        /// <summary>
        /// Static, so changing MaxAge affects every pending assembler.
        /// </summary>
        private static int _MaxAge = 2;
        public static int MaxAge
        {
            get { return _MaxAge; }
            set { _MaxAge = value; }
        }

        private int Age;

        private List<Fragment> Fragments = new List<Fragment>();

        public Assembler(Fragment fragment)
        {
            Add(fragment);
        }

        public void Add(Fragment fragment)
        {
            int index;
            // Sorted insertion: with 20 and 22 stored, 21 goes to index 1. Equal numbers go after
            // the existing one.
            for (index = 0; index < Fragments.Count; index++)
            {
                Fragment existingFragment = Fragments[index];
                if (fragment.SequenceNumber < existingFragment.SequenceNumber)
                {
                    // insert here
                    Fragments.Insert(index, fragment);
                    return;
                }
            }

            // insert at end
            Fragments.Add(fragment);
        }

        public void IncreaseAge()
        {
            Age++;
        }

        public bool IsAged
        {
            get { return Age >= MaxAge; }
        }

        public bool IsComplete
        {
            get
            {
                // The constructor always adds a fragment, so index 0 exists.
                if (!Fragments[0].First)
                {
                    return false;
                }

                if (!Fragments[Fragments.Count - 1].Last)
                {
                    return false;
                }

                // With 20 (First), 21 and 22 (Last) this returns true; with 20 and 22, expected is
                // 21 at the second fragment, so it returns false.
                long expected = -1;
                foreach (var fragment in Fragments)
                {
                    if (expected == -1)
                    {
                        expected = fragment.SequenceNumber;
                    }
                    else
                    {
                        expected++;
                        if (expected != fragment.SequenceNumber)
                        {
                            return false;
                        }
                    }
                }
                return true;
            }
        }

        public DataBuffer Assemble(out long sequenceNumber)
        {
            // The first pass sums lengths and finds the highest sequence number, so the buffer is
            // allocated once at its exact size.
            int length = 0;
            sequenceNumber = 0;
            foreach (var fragment in Fragments)
            {
                sequenceNumber = MathAssistant.Max(sequenceNumber, fragment.SequenceNumber);
                length += fragment.Buffer.Length;
            }

            // The second pass copies each buffer at a running offset: lengths 100 and 50 give a
            // 150-byte buffer written at 0 and then at 100.
            int index = 0;
            var dataBuffer = DataBuffer.Allocate(length);
            foreach (var fragment in Fragments)
            {
                var partitionBuffer = fragment.Buffer;
                int partitionBufferLength = partitionBuffer.Length;
                dataBuffer.Write(partitionBuffer, index);
                index += partitionBufferLength;
            }

            return dataBuffer;
        }
    }
}
