/*
 * Builds and reads an SCTP ERROR chunk: a 4-byte header of type, flags and length, followed by
 * error causes laid end to end. GetBytes writes the header bytes and then each cause in array
 * order, and only then inserts the length. ParseBytes reads causes until it reaches the declared
 * length. It returns null with offsetPlus 0 if any cause fails to parse or an exception is thrown.
 */
using System;
using System.Collections.Generic;
using System.Text;

namespace VALMEBEX.IceLink.Sctp
{
    internal class ErrorChunk : ControlChunk
    {
		public ErrorCause[] ErrorCauses { get; set; }

        public ErrorChunk(ErrorCause[] errorCauses)
            : base()
        {
            CanBundleWithDataAndSackChunks = false;
            Type = ChunkType.Error;

            ErrorCauses = errorCauses;

			Unrecognized = false;
		}

        public override byte[] GetBytes()
        {
            return GetBytes(this);
        }

        public static byte[] GetBytes(ErrorChunk chunk)
        {
            var bytes = new ByteCollection();

            // The length goes in at index 2 only after the causes are added, and it counts its own
            // two bytes. For example, type and flags (2) plus one 8-byte cause give a Count of 10,
            // so 12 is written.
            bytes.Add(chunk.Type);
            bytes.Add(0); // Extra bits are ignored

            // Error causes
            for (int i = 0; i < chunk.ErrorCauses.Length; i++)
            {
                bytes.AddRange(chunk.ErrorCauses[i].GetBytes());
            }

            // Update length
            bytes.InsertRange(2, Binary.ToBytes16(bytes.Count + 2, false));

            return bytes.ToArray();
        }

        public static ErrorChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                // Length
                int length = Binary.FromBytes16(bytes, 2, false);

                // Chunk value
                int offset = 4;

                var errorCause = new List<ErrorCause>();
                while (offset < length)
                {
                    // Inside the loop offsetPlus holds the size of one cause; it becomes the total
                    // bytes consumed only after the loop ends.
                    var thisCause = ErrorCause.ParseBytes(bytes, offset, out offsetPlus);
                    if (thisCause == null)
                    {
                        offsetPlus = 0;
                        return null;
                    }
                    offset += offsetPlus;
                    errorCause.Add(thisCause);
                }

                offsetPlus = offset;

                return new ErrorChunk(errorCause.ToArray());
            }
            catch (Exception)
            {
                offsetPlus = 0;
                Log.Warn("Could not parse SCTP Error chunk");
                return null;
            }
        }
    }
}
