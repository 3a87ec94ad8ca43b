/*
 * Holds the NAL unit type numbers used in this namespace and maps a header byte onto them.
 * GetNaluType masks the byte with Nalu.TypeMask and returns a constant for each case in its
 * switch, or Unknown for the rest. Nalu.GetNalu then skips Unknown units, while Packet.Wrap passes
 * them on as single units.
 */
using System;

namespace VALMEBEX.IceLink.H264
{
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Design", "CA1052:StaticHolderTypesShouldBeSealed")]
    [System.Diagnostics.CodeAnalysis.SuppressMessage("Microsoft.Usage", "CA1806:DoNotIgnoreMethodResults", MessageId = "System.Enum.IsDefined(System.Type,System.Object)")]
    internal class NaluType
    {
        // Used to define individual NAL units
        public const int Unknown = 0;
        public const int Slice = 1;
        public const int Idr = 5;
        public const int Sei = 6;
        public const int Sps = 7;
        public const int Pps = 8;
        public const int Aud = 9;

        // Used to define aggregate packet types
        public const int StapA = 24;
        public const int StapB = 25;
        public const int Mtap16 = 26;
        public const int Mtap24 = 27;
        public const int FuA = 28;
        public const int FuB = 29;

        /// <summary>
        /// The argument is a whole header byte. For example, 0x67 masks to 7 and yields Sps, while
        /// 0x7C masks to 28 and yields FuA.
        /// </summary>
        public static int GetNaluType(int type)
        {
            switch (type & Nalu.TypeMask)
            {
                case NaluType.Idr:
                    return NaluType.Idr;

                case NaluType.Pps:
                    return NaluType.Pps;

                case NaluType.Sei:
                    return NaluType.Sei;

                case NaluType.Slice:
                    return NaluType.Slice;

                case NaluType.Sps:
                    return NaluType.Sps;

                case NaluType.StapA:
                    return NaluType.StapA;

                case NaluType.StapB:
                    return NaluType.StapB;

                case NaluType.Mtap16:
                    return NaluType.Mtap16;

                case NaluType.Mtap24:
                    return NaluType.Mtap24;

                case NaluType.FuA:
                    return NaluType.FuA;

                case NaluType.FuB:
                    return NaluType.FuA;

                default:
                    return NaluType.Unknown;
            }
        }

        /// <summary>
        /// When given a result of GetNaluType, as Packet.Wrap does, this accepts Unknown, Slice,
        /// Idr, Sei, Sps and Pps, and rejects the aggregate and fragment types from 24 upwards.
        /// </summary>
        public static bool IsSingleNalu(int type)
        {
            // Note: 0 is an unspecified single NALU type. These packets will be passed along as
            // they may be valid, but we do not keep them in the NALU list.
            return (type >= 0 && type < 23);
        }
    }
}
