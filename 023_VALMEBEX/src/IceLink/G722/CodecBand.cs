/*
 * Mutable per-band state for the G.722 codec: five integer properties and eight integer arrays,
 * each allocated once by the constructor.
 */
namespace VALMEBEX.IceLink.G722
{
    internal class CodecBand
    {
        public int S { get; set; }
        public int Sp { get; set; }
        public int Sz { get; set; }
        public int[] R { get; set; }
        public int[] A { get; set; }
        public int[] Ap { get; set; }
        public int[] P { get; set; }
        public int[] D { get; set; }
        public int[] B { get; set; }
        public int[] Bp { get; set; }

        public int[] Sg { get; set; }
        public int Nb { get; set; }
        public int Det { get; set; }

        /// <summary>
        /// R, A, Ap and P get three slots and D, B, Bp and Sg get seven, while scalars stay zero;
        /// public setters can replace arrays with other sizes.
        /// </summary>
        public CodecBand()
        {
            R = new int[3];
            A = new int[3];
            Ap = new int[3];
            P = new int[3];
            D = new int[7];
            B = new int[7];
            Bp = new int[7];
            Sg = new int[7];
        }
    }
}
