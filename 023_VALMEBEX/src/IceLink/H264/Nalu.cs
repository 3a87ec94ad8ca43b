/*
 * Represents one H.264 NAL unit as a view over a DataBuffer and finds unit boundaries in
 * start-code-delimited streams. FindNextNalu scans for the three-byte start code. GetNalu cuts the
 * bytes from a given offset up to the next start code and reports that code's length, so
 * Packet.Packetize can step over it. The header getters read their fields from the unit's first
 * byte using the static masks.
 */
using System;

namespace VALMEBEX.IceLink.H264
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public class Nalu
    {
        private static DataBuffer _StartCode = DataBuffer.Wrap(new byte[] { 0, 0, 0, 1 });
        public static DataBuffer StartCode { get { return _StartCode; } }

        public DataBuffer Buffer { get; private set; }

        /// <summary>
        /// NalRefIdc keeps its bits in place (masked with 0x60) and Type fills the low five bits,
        /// so their sum rebuilds the header byte without the top bit; for example, 0x65 gives 0x60
        /// + 5.
        /// </summary>
        public int Header { get { return NalRefIdc + Type; } }
        public DataBuffer Payload { get { return Buffer.Subset(1); } }

        public static int FBitMask { get { return 0x80; } }
        public static int NriMask { get { return 0x60; } }
        public static int TypeMask { get { return 0x1F; } }

        protected enum SliceTypeDefs
        {
            P = 0x0000,
            B = 0x0001,
            I = 0x0002,
            SP = 0x0003,
            SI = 0x0004,
            PNonVcl = 0x0005,
            BNonVcl = 0x0006,
            INonVcl = 0x0007,
            SPNonVcl = 0x0008,
            SINonVcl = 0x0009
        }

        public bool FBit { get { return ((Buffer.Read8(0) & FBitMask) == 1); } }
        public int NalRefIdc { get { return Buffer.Read8(0) & NriMask; } }
        /// <summary>
        /// Goes through NaluType.GetNaluType, so type values that its switch does not list come
        /// back as Unknown (0).
        /// </summary>
        public int Type { get { return NaluType.GetNaluType(Buffer.Read8(0)); } }
        /// <summary>
        /// The two-byte length of the whole unit, header included, which Packet.GetBytes writes
        /// ahead of each unit in a STAP-A payload.
        /// </summary>
        public DataBuffer ShortLength { get { return DataBuffer.Wrap(Binary.ToBytes16(Buffer.Length, false)); } }

        protected int FrameNum { get; private set; }
        protected int PpsId { get; private set; }
        protected int SpsId { get; private set; }
        protected int IdrPicId { get; private set; }
        protected int FieldPicFlag { get; private set; }
        protected int BottomFieldFlag { get; private set; }
        protected int PicOrderCntType { get; private set; }
        protected int IdrPicFlag { get; private set; }
        protected int SliceType { get; private set; }
        protected int FirstMbInSlice { get; private set; }
        protected int PicOrderCntLsb { get; private set; }
        protected int[] DeltaPicOrderCnt { get; private set; }

        public Nalu()
        {
        }

        public Nalu(DataBuffer naluBytes)
        {
            Buffer = naluBytes;
        }

        public DataBuffer GetBytes()
        {
            return Buffer;
        }

        public static Nalu GetNalu(DataBuffer encodedData)
        {
            var nextStartCodeLength = 0;
            return GetNalu(encodedData, 0, out nextStartCodeLength);
        }

        /// <summary>
        /// nalStart must point just past a start code. A unit whose type maps to Unknown, or whose
        /// FBit reads true, is skipped by recursing from the following start code. The returned
        /// unit can therefore begin later than nalStart, and callers find its real position from
        /// its Buffer.Index.
        /// </summary>
        public static Nalu GetNalu(DataBuffer encodedData, int nalStart, out int nextStartCodeLength)
        {
            if (nalStart > encodedData.Length)
            {
                nextStartCodeLength = 0;
                return null;
            }

            var nextStart = FindNextNalu(encodedData, nalStart);
            nextStartCodeLength = nalStart;

            if (nextStart < 0)
            {
                nextStart = encodedData.Length;
            }
            else
            {
                // FindNextNalu returns the offset just past 00 00 01. A zero byte four places back
                // means the four-byte form 00 00 00 01 was used. For example, a return of 100 with
                // a zero at 96 gives a length of 4, and the current unit ends at 96.
                if (encodedData.Read8(nextStart - 4) == 0)
                {
                    nextStartCodeLength = 4;
                }
                else
                {
                    nextStartCodeLength = 3;
                }
                nextStart -= nextStartCodeLength;
            }

            var result = new Nalu(encodedData.Subset(nalStart, nextStart - nalStart));
            if (result.FBit || result.Type == NaluType.Unknown)
            {
                return GetNalu(encodedData, nextStart + nextStartCodeLength, out nextStartCodeLength);
            }

            return result;
        }

        public static int FindNalu(DataBuffer encodedData)
        {
            return FindNextNalu(encodedData, 0);
        }

        /// <summary>
        /// Returns the offset of the first byte after the next 00 00 01 at or after start, or -1
        /// once the scan reaches Length - 3. A match at that last position is not reported. For
        /// example, 00 00 01 at offset 0 gives 3.
        /// </summary>
        public static int FindNextNalu(DataBuffer encodedData, int start)
        {
            var i = start;
            var lastLookup = encodedData.Length - 3;

            var eob = i >= lastLookup;
            var find = (encodedData.Read24(i) == 1);

            while (!eob && !find)
            {
                i += 1;

                eob = i >= lastLookup;
                find = (encodedData.Read24(i) == 1);
            }

            if (eob)
            {
                return -1;
            }

            return i + 3;
        }

        private string GetNaluKey()
        {
            return FrameNum.ToString() + "." + PpsId.ToString() + "." + FieldPicFlag.ToString() + "." + BottomFieldFlag.ToString() + "." + NalRefIdc.ToString() + "." + PicOrderCntType.ToString() + "." + IdrPicFlag.ToString();
        }
    }
}
