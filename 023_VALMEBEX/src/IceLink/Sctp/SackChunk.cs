/*
 * Models an SCTP selective acknowledgement made of a cumulative TSN ack, an advertised receiver
 * window, gap ack blocks and duplicate TSNs. GetBytes writes a 16-byte header followed by 4 bytes
 * per gap block and per duplicate TSN, trimming both lists to fit an optional size limit.
 * ParseBytes reads the same layout back. Gap blocks are encoded and decoded relative to the
 * cumulative TSN ack, so those two values always travel together.
 */
using System;
using System.Text;
using System.Collections.Generic;


namespace VALMEBEX.IceLink.Sctp
{
    /// <summary>
    /// SCTP SACK Chunk
    /// </summary>
    internal class SackChunk : ControlChunk
    {
        /// <summary>
        /// No limit placed on the number of ack blocks that can be included in the SACK.
        /// </summary>
        public static int Unset = -1;

        public long CumulativeTsnAck { get; set; }

        public long AdvertisedReceiverWindowCredit { get; set; }

        /// <summary>
        /// Counts as zero when the array is null, which the constructor prevents but a later
        /// assignment to GapAckBlocks can still cause.
        /// </summary>
        public int NumberOfGapAckBlocks
        {
            get
            {
                if (GapAckBlocks == null)
                    return 0;
                return GapAckBlocks.Length;
            }
        }

        /// <summary>
        /// DuplicateTsns stays null whenever none are passed in or parsed, so a null array is read
        /// as zero duplicates here and during serialization.
        /// </summary>
        public int NumberOfDuplicateTsns
        {
            get
            {
                if (DuplicateTsns == null)
                    return 0;
                return DuplicateTsns.Length;
            }
        }

        public GapAckBlock[] GapAckBlocks { get; set; }

        public long[] DuplicateTsns { get; set; }



        /// <summary>
        /// Creates a selective acknoledgement chunk.
        /// </summary>
        public SackChunk(long cumulativeTsnAck, long advertisedReceiverWindowCredit, GapAckBlock[] gapAckBlocks, long[] duplicateTsns)
        {
            Type = ChunkType.Sack;
            CumulativeTsnAck = cumulativeTsnAck;
            AdvertisedReceiverWindowCredit = advertisedReceiverWindowCredit;
            // Null gap blocks become an empty array so Equals and serialization can read Length
            // directly, while DuplicateTsns is kept as given and may be null.
            GapAckBlocks = gapAckBlocks ?? new GapAckBlock[0];
            DuplicateTsns = duplicateTsns;

            CanBundleWithDataAndSackChunks = true;
            Unrecognized = false;
        }

        public override string ToString()
        {
            string retVal = "SCTP SACK. Cumulative: {0}. Number of blocks: {1}.";
            retVal = string.Format(retVal, CumulativeTsnAck.ToString(), NumberOfGapAckBlocks.ToString());
            // Blocks are printed with their absolute TSN ranges, not with the offsets used on the
            // wire.
            if (NumberOfGapAckBlocks > 0)
            {
                GapAckBlock block = null;
                for (int i = 0; i < GapAckBlocks.Length; i++)
                {
                    retVal += " ";
                    block = GapAckBlocks[i];
                    retVal += string.Format("Block {0}: start {1}, end {2}.", i.ToString(), block.AbsoluteGapAckBlockStart.ToString(), block.AbsoluteGapAckBlockEnd.ToString());
                }
                retVal += ".";
            }
            retVal += string.Format(" Advertised receiver window credit: {0}. Number of duplicate TSNs: {1}.", AdvertisedReceiverWindowCredit.ToString(), NumberOfDuplicateTsns.ToString());
            if (NumberOfDuplicateTsns > 0)
            {
                retVal += "Duplicates: ";
                for (int i = 0; i < DuplicateTsns.Length; i++)
                {
                    retVal += DuplicateTsns[i].ToString() + ", ";
                }
                // Drops the trailing comma and space left after the last duplicate.
                retVal = retVal.Substring(0, retVal.Length - 2);
            }
            return retVal;
        }

        /// <summary>
        /// Creating the byte representation of the SACK.  No gap accks limit.
        /// </summary>
        public override byte[] GetBytes()
        {
            return GetBytes(this, Unset);
        }

        /// <summary>
        /// Created the byte representation of the SACK.  Does not exceed the size limit.
        /// </summary>
        /// <param name="sizeLimit">Maxiumum byte length allowed to be returned.</param>
        /// <returns>Byte array representation of the SCTP SACK.</returns>
        public byte[] GetBytes(int sizeLimit)
        {
            return GetBytes(this, sizeLimit);
        }

        /// <summary>
        /// Compares only the cumulative TSN ack and each gap block's absolute start and end, in
        /// order. The window credit and duplicate TSNs do not affect equality.
        /// </summary>
        public bool Equals(SackChunk chunk)
        {
            if (CumulativeTsnAck != chunk.CumulativeTsnAck) return false;
            if (GapAckBlocks.Length != chunk.GapAckBlocks.Length) return false;
            GapAckBlock thisBlock, otherBlock;
            for (int i = 0; i < GapAckBlocks.Length; i++)
            {
                thisBlock = GapAckBlocks[i];
                otherBlock = chunk.GapAckBlocks[i];
                if (thisBlock.AbsoluteGapAckBlockStart != otherBlock.AbsoluteGapAckBlockStart) return false;
                if (thisBlock.AbsoluteGapAckBlockEnd != otherBlock.AbsoluteGapAckBlockEnd) return false;
            }
            return true;
        }

        /// <summary>
        /// Converts the chunk object to its byte representation.
        /// </summary>
        public static byte[] GetBytes(SackChunk chunk, int sizeLimit)
        {
            // The fixed header is type and flags (1 byte each), length (2), cumulative TSN ack
            // (4), window credit (4), and the two list counts (2 each).
            int sackByteSize = 16;
            // A limit below the header size cannot be met even with empty lists, so this throws
            // instead of returning a truncated chunk.
            if (sizeLimit != Unset && sackByteSize > sizeLimit)
            {
                throw new Exception("SCTP chunk limit is set too low and prevents SCTP SACK chunk dispatching.");
            }

            VALMEBEX.ByteCollection chunkBytes = new VALMEBEX.ByteCollection();
            
            chunkBytes.Add(chunk.Type);
            chunkBytes.Add(0); // No flags are used

            // The Gap Ack Blocks and Duplicate TSNs must get iterated through twice while converting to bytes
            // This creates some problems with changing lists.  To work around this, we construct the bytes first
            // with the sizeLimit respected
            int gapAckBlockLength = (sizeLimit != Unset ? MathAssistant.Min(chunk.NumberOfGapAckBlocks, (int)MathAssistant.Floor((sizeLimit - sackByteSize) / 4)) : chunk.NumberOfGapAckBlocks);
            // Gap blocks get room first and keep only the leading entries that fit in 4-byte
            // slots. For example, sizeLimit 40 with 5 blocks gives min(5, (40-16)/4 = 6) = 5
            // blocks, for a size of 36.
            sackByteSize += gapAckBlockLength * 4;

            // Duplicate TSNs get only the space that remains. Continuing the example with 3
            // duplicates gives min(3, (40-36)/4 = 1) = 1, so the length is 40.
            int duplicateTsnLength = (sizeLimit != Unset ? MathAssistant.Min(chunk.NumberOfDuplicateTsns, (int)MathAssistant.Floor((sizeLimit - sackByteSize) / 4)) : chunk.NumberOfDuplicateTsns);
            sackByteSize += duplicateTsnLength * 4;

            // The length field holds the final trimmed size including the header. The counts
            // written next match the trimmed lists, so the header agrees with the bytes that
            // follow.
            chunkBytes.AddRange(Binary.ToBytes16(sackByteSize, false));
            chunkBytes.AddRange(Binary.ToBytes32(chunk.CumulativeTsnAck, false));
            chunkBytes.AddRange(Binary.ToBytes32(chunk.AdvertisedReceiverWindowCredit, false));
            chunkBytes.AddRange(Binary.ToBytes16(gapAckBlockLength, false));
            chunkBytes.AddRange(Binary.ToBytes16(duplicateTsnLength, false));

            for (int i = 0; i < gapAckBlockLength; i++)
            {
                // Each block is written relative to the cumulative TSN ack rather than as absolute
                // TSNs.
                chunkBytes.AddRange(chunk.GapAckBlocks[i].GetBytes(chunk.CumulativeTsnAck));
            }

            for (int i = 0; i < duplicateTsnLength; i++)
            {
                chunkBytes.AddRange(Binary.ToBytes32(chunk.DuplicateTsns[i], false));
            }

            return chunkBytes.ToArray();
        }

        /// <summary>
        /// Parses a SACK from the wire.
        /// </summary>
        public static SackChunk ParseBytes(byte[] bytes, out int offsetPlus)
        {
            try
            {
                // Offsets 0 to 3 (type, flags, length) are skipped and the length field is not
                // used. The bytes consumed are worked out from the two counts instead.
                long cumulativeTsnAck = Binary.FromBytes32(bytes, 4, false);
                long advertisedReceiverWindowCredit = Binary.FromBytes32(bytes, 8, false);
                int numberOfGapAckBlocks = Binary.FromBytes16(bytes, 12, false);
                int numberOfDuplicateTsns = Binary.FromBytes16(bytes, 14, false);

                // Construct the chunk
                SackChunk retVal = new SackChunk(cumulativeTsnAck, advertisedReceiverWindowCredit, null, null);

                // Gap blocks begin right after the 16-byte header. Each block parse reports how
                // many bytes it used, and that moves the offset forward.
                int offset = 16;
                if (numberOfGapAckBlocks > 0)
                {
                    GapAckBlock[] gapBlocks = new GapAckBlock[numberOfGapAckBlocks];
                    for (int i = 0; i < numberOfGapAckBlocks; i++)
                    {
                        gapBlocks[i] = GapAckBlock.ParseBytes(bytes, offset, cumulativeTsnAck, out offsetPlus);
                        offset += offsetPlus;
                    }
                    retVal.GapAckBlocks = gapBlocks;
                }

                // Duplicate TSNs follow the gap blocks at 4 bytes each. With a zero count,
                // DuplicateTsns stays null.
                if (numberOfDuplicateTsns > 0)
                {
                    long[] duplicateBlocks = new long[numberOfDuplicateTsns];
                    for (int i = 0; i < numberOfDuplicateTsns; i++)
                    {
                        duplicateBlocks[i] = Binary.FromBytes32(bytes, offset, false);
                        offset += 4;
                    }
                    retVal.DuplicateTsns = duplicateBlocks;
                }

                // Reports the total bytes read from the start of the chunk, so the caller can move
                // on to the next chunk.
                offsetPlus = offset;

                return retVal;
            }
            catch (Exception)
            {
                // Any exception while reading yields null with zero bytes consumed, rather than a
                // partly filled chunk.
                offsetPlus = 0;
                return null;
            }
        }
    }
}
