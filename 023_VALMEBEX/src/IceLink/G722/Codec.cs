/*
 * The G.722 sub-band ADPCM codec in integer form. Encode passes each pair of 16-bit samples
 * through a transmit QMF that splits them into a low and a high band, quantizes each band's
 * prediction error, adapts that band's scale and predictor, and packs both codes into one byte.
 * Decode splits each byte, rebuilds both bands with the same adaptation and joins them through the
 * receive QMF into two samples. CodecState carries the QMF delay line and both CodecBand
 * predictors from call to call, so one state must serve one direction of one stream, in sample
 * order.
 */
namespace VALMEBEX.IceLink.G722
{
    /// <summary>
    /// The state of one direction of a G.722 stream: the QMF delay line and the two sub-bands.
    /// </summary>
    internal class CodecState
    {
        public int BitsPerSample { get; private set; }
        public int[] X { get; private set; }
        public CodecBand[] Band { get; private set; }

        /// <summary>
        /// The rate (64000, 56000 or 48000) sets 8, 7 or 6 bits for each code.
        /// </summary>
        public CodecState(int rate)
        {
            // Any rate other than 48000 or 56000 gives 8 bits.
            BitsPerSample = rate == 48000 ? 6 : (rate == 56000 ? 7 : 8);
            // The QMF delay line; each code shifts two new samples into it.
            X = new int[24];
            Band = new CodecBand[] { new CodecBand(), new CodecBand() };
            // These equal Scale(0, 8) and Scale(0, 10): 2048 >> 8 = 8 and 8 × 4 = 32; 2048 >> 10 =
            // 2 and 2 × 4 = 8.
            Band[0].Det = 32;
            Band[1].Det = 8;
        }
    }

    /// <summary>
    /// ITU-T G.722 sub-band ADPCM: 16 kHz 16-bit samples, two to each code, one code to a byte.
    /// </summary>
    internal class Codec
    {
        /// <summary>
        /// Taps applied forwards to the even positions of X and backwards to the odd ones.
        /// </summary>
        private static readonly int[] QmfCoeffs = { 3, -11, 12, 32, -210, 951, 3876, -805, 362, -156, 53, -11 };
        /// <summary>
        /// Q6 levels, scaled by Det, are tested against the low-band error, and Iln or Ilp turn the
        /// chosen level into a 6-bit code by sign. Wl and Rl42 drive the low-band scale update, and
        /// Ilb is read only by Scale.
        /// </summary>
        private static readonly int[] Q6 = { 0, 35, 72, 110, 150, 190, 233, 276, 323, 370, 422, 473, 530, 587, 650, 714, 786, 858, 940, 1023, 1121, 1219, 1339, 1458, 1612, 1765, 1980, 2195, 2557, 2919, 0, 0 };
        private static readonly int[] Iln = { 0, 63, 62, 31, 30, 29, 28, 27, 26, 25, 24, 23, 22, 21, 20, 19, 18, 17, 16, 15, 14, 13, 12, 11, 10, 9, 8, 7, 6, 5, 4, 0 };
        private static readonly int[] Ilp = { 0, 61, 60, 59, 58, 57, 56, 55, 54, 53, 52, 51, 50, 49, 48, 47, 46, 45, 44, 43, 42, 41, 40, 39, 38, 37, 36, 35, 34, 33, 32, 0 };
        private static readonly int[] Wl = { -60, -30, 58, 172, 334, 538, 1198, 3042 };
        private static readonly int[] Rl42 = { 0, 7, 6, 5, 4, 3, 2, 1, 7, 6, 5, 4, 3, 2, 1, 0 };
        private static readonly int[] Ilb = { 2048, 2093, 2139, 2186, 2233, 2282, 2332, 2383, 2435, 2489, 2543, 2599, 2656, 2714, 2774, 2834, 2896, 2960, 3025, 3091, 3158, 3228, 3298, 3371, 3444, 3520, 3597, 3676, 3756, 3838, 3922, 4008 };
        /// <summary>
        /// Inverse-quantizer outputs, indexed by a 4-bit (Qm4), 5-bit (Qm5) or 6-bit (Qm6) low-band
        /// code; Qm2 is indexed by the 2-bit high-band code.
        /// </summary>
        private static readonly int[] Qm4 = { 0, -20456, -12896, -8968, -6288, -4240, -2584, -1200, 20456, 12896, 8968, 6288, 4240, 2584, 1200, 0 };
        private static readonly int[] Qm5 = { -280, -280, -23352, -17560, -14120, -11664, -9752, -8184, -6864, -5712, -4696, -3784, -2960, -2208, -1520, -880, 23352, 17560, 14120, 11664, 9752, 8184, 6864, 5712, 4696, 3784, 2960, 2208, 1520, 880, 280, -280 };
        private static readonly int[] Qm6 = { -136, -136, -136, -136, -24808, -21904, -19008, -16704, -14984, -13512, -12280, -11192, -10232, -9360, -8576, -7856, -7192, -6576, -6000, -5456, -4944, -4464, -4008, -3576, -3168, -2776, -2400, -2032, -1688, -1360, -1040, -728, 24808, 21904, 19008, 16704, 14984, 13512, 12280, 11192, 10232, 9360, 8576, 7856, 7192, 6576, 6000, 5456, 4944, 4464, 4008, 3576, 3168, 2776, 2400, 2032, 1688, 1360, 1040, 728, 432, 136, -432, -136 };
        private static readonly int[] Qm2 = { -7408, -1616, 7408, 1616 };
        /// <summary>
        /// Ihn and Ihp turn the high-band decision and sign into a code, and Wh and Rh2 drive the
        /// high-band scale update.
        /// </summary>
        private static readonly int[] Ihn = { 0, 1, 0 };
        private static readonly int[] Ihp = { 0, 3, 2 };
        private static readonly int[] Wh = { 0, -214, 798 };
        private static readonly int[] Rh2 = { 2, 1, 2, 1 };

        /// <summary>
        /// Encodes the 16-bit samples of input into output, one byte for each pair of samples.
        /// </summary>
        public void Encode(CodecState state, DataBuffer input, DataBuffer output)
        {
            int[] x = state.X;
            CodecBand low = state.Band[0];
            CodecBand high = state.Band[1];
            int outputIndex = 0;
            // Each step reads 4 bytes and writes one output byte, and trailing bytes are ignored:
            // a 10-byte input gives codes for bytes 0-7 only.
            for (int j = 0; j + 3 < input.Length; j += 4)
            {
                // transmit QMF
                for (int i = 0; i < 22; i++)
                {
                    // Drops the two oldest samples.
                    x[i] = x[i + 2];
                }
                x[22] = input.Read16Signed(j);
                x[23] = input.Read16Signed(j + 2);
                int sumEven = 0;
                int sumOdd = 0;
                for (int i = 0; i < 12; i++)
                {
                    sumOdd += x[2 * i] * QmfCoeffs[i];
                    sumEven += x[2 * i + 1] * QmfCoeffs[11 - i];
                }
                // The low band is the sum and the high band the difference, both shifted down by
                // 14.
                int xLow = (sumEven + sumOdd) >> 14;
                int xHigh = (sumEven - sumOdd) >> 14;

                // low band: SUBTRA, QUANTL, INVQAL, LOGSCL, SCALEL
                int el = Saturate(xLow - low.S);
                // Negative errors map to -(el+1), so -1 becomes 0.
                int wd = (el >= 0) ? el : -(el + 1);
                int q;
                // Finds the first level that wd falls below; when none does, q ends at 30.
                for (q = 1; q < 30; q++)
                {
                    if (wd < ((Q6[q] * low.Det) >> 12))
                    {
                        break;
                    }
                }
                int iLow = (el < 0) ? Iln[q] : Ilp[q];
                // The top four bits of the 6-bit code drive the inverse quantizer and the
                // adaptation. Decode cuts its code to these same four bits at every rate, so both
                // sides adapt alike.
                int ril = iLow >> 2;
                int dLow = (low.Det * Qm4[ril]) >> 15;
                // Scales the log step by 127/128, adds the Wl step, clamps to 0..18432, then
                // derives Det from it.
                low.Nb = Clamp(((low.Nb * 127) >> 7) + Wl[Rl42[ril]], 18432);
                low.Det = Scale(low.Nb, 8);
                // The predictor is fed the quantized difference, the one the decoder can also
                // compute, rather than el.
                Block4(low, dLow);

                // high band: SUBTRA, QUANTH, INVQAH, LOGSCH, SCALEH
                int eh = Saturate(xHigh - high.S);
                wd = (eh >= 0) ? eh : -(eh + 1);
                // A single threshold picks between the two magnitudes.
                int mih = (wd >= ((564 * high.Det) >> 12)) ? 2 : 1;
                int iHigh = (eh < 0) ? Ihn[mih] : Ihp[mih];
                int dHigh = (high.Det * Qm2[iHigh]) >> 15;
                high.Nb = Clamp(((high.Nb * 127) >> 7) + Wh[Rh2[iHigh]], 22528);
                high.Det = Scale(high.Nb, 10);
                Block4(high, dHigh);

                // iHigh fills the top two bits and iLow the low six, and the shift drops low-band
                // bits. At 6 bits the shift is 2, matching Decode's code & 0x0F and (code >> 4) &
                // 0x03.
                output.Write8(((iHigh << 6) | iLow) >> (8 - state.BitsPerSample), outputIndex++);
            }
        }

        /// <summary>
        /// Decodes the codes of input into 16-bit samples in output, two for each code.
        /// </summary>
        public void Decode(CodecState state, DataBuffer input, DataBuffer output)
        {
            int[] x = state.X;
            CodecBand low = state.Band[0];
            CodecBand high = state.Band[1];
            int outputIndex = 0;
            // Each input byte is one code and yields 4 output bytes, so output must hold 4 ×
            // input.Length bytes.
            for (int j = 0; j < input.Length; j++)
            {
                int code = input.Read8(j);
                int wd1, wd2, iHigh;
                // wd2 uses the full code to rebuild the sample, while wd1 is cut to the 4 bits
                // that the encoder adapted from.
                if (state.BitsPerSample == 6)
                {
                    wd1 = code & 0x0F;
                    iHigh = (code >> 4) & 0x03;
                    wd2 = Qm4[wd1];
                }
                else if (state.BitsPerSample == 7)
                {
                    wd1 = code & 0x1F;
                    iHigh = (code >> 5) & 0x03;
                    wd2 = Qm5[wd1];
                    wd1 >>= 1;
                }
                else
                {
                    wd1 = code & 0x3F;
                    iHigh = (code >> 6) & 0x03;
                    wd2 = Qm6[wd1];
                    wd1 >>= 2;
                }

                // low band: INVQBL, RECONS, LIMIT, INVQAL, LOGSCL, SCALEL
                int rLow = Limit(low.S + ((low.Det * wd2) >> 15));
                int dLow = (low.Det * Qm4[wd1]) >> 15;
                low.Nb = Clamp(((low.Nb * 127) >> 7) + Wl[Rl42[wd1]], 18432);
                low.Det = Scale(low.Nb, 8);
                Block4(low, dLow);

                // high band: INVQAH, RECONS, LIMIT, LOGSCH, SCALEH
                int dHigh = (high.Det * Qm2[iHigh]) >> 15;
                int rHigh = Limit(dHigh + high.S);
                high.Nb = Clamp(((high.Nb * 127) >> 7) + Wh[Rh2[iHigh]], 22528);
                high.Det = Scale(high.Nb, 10);
                Block4(high, dHigh);

                // receive QMF
                for (int i = 0; i < 22; i++)
                {
                    x[i] = x[i + 2];
                }
                // Turns the two bands back into a sum and a difference for the synthesis filter.
                x[22] = rLow + rHigh;
                x[23] = rLow - rHigh;
                int xOut1 = 0;
                int xOut2 = 0;
                for (int i = 0; i < 12; i++)
                {
                    xOut2 += x[2 * i] * QmfCoeffs[i];
                    xOut1 += x[2 * i + 1] * QmfCoeffs[11 - i];
                }
                // xOut1 is written first; each output is shifted down by 11 and saturated to 16
                // bits.
                output.Write16(Saturate(xOut1 >> 11), outputIndex);
                output.Write16(Saturate(xOut2 >> 11), outputIndex + 2);
                outputIndex += 4;
            }
        }

        /// <summary>
        /// Block 4: reconstruction and the adaptive pole and zero predictor update.
        /// </summary>
        private static void Block4(CodecBand s, int d)
        {
            // Stores the current difference, the reconstructed signal and the partial signal at
            // index 0.
            s.D[0] = d;
            s.R[0] = Saturate(s.S + d);
            s.P[0] = Saturate(s.Sz + d);

            // UPPOL2
            for (int i = 0; i < 3; i++)
            {
                // For values in the 16-bit range, >> 15 gives 0 or -1, which serves as the sign.
                s.Sg[i] = s.P[i] >> 15;
            }
            int wd1 = Saturate(s.A[1] << 2);
            int wd2 = (s.Sg[0] == s.Sg[1]) ? -wd1 : wd1;
            if (wd2 > 32767)
            {
                wd2 = 32767;
            }
            int wd3 = (wd2 >> 7) + ((s.Sg[0] == s.Sg[2]) ? 128 : -128);
            wd3 += (s.A[2] * 32512) >> 15;
            // Keeps the second pole coefficient within ±12288.
            s.Ap[2] = wd3 > 12288 ? 12288 : (wd3 < -12288 ? -12288 : wd3);

            // UPPOL1
            s.Sg[0] = s.P[0] >> 15;
            s.Sg[1] = s.P[1] >> 15;
            wd1 = (s.Sg[0] == s.Sg[1]) ? 192 : -192;
            wd2 = (s.A[1] * 32640) >> 15;
            s.Ap[1] = Saturate(wd1 + wd2);
            // Bounds the first pole coefficient by 15360 minus the second.
            wd3 = Saturate(15360 - s.Ap[2]);
            if (s.Ap[1] > wd3)
            {
                s.Ap[1] = wd3;
            }
            else if (s.Ap[1] < -wd3)
            {
                s.Ap[1] = -wd3;
            }

            // UPZERO
            wd1 = (d == 0) ? 0 : 128;
            s.Sg[0] = d >> 15;
            for (int i = 1; i < 7; i++)
            {
                s.Sg[i] = s.D[i] >> 15;
                wd2 = (s.Sg[i] == s.Sg[0]) ? wd1 : -wd1;
                wd3 = (s.B[i] * 32640) >> 15;
                s.Bp[i] = Saturate(wd2 + wd3);
            }

            // DELAYA
            for (int i = 6; i > 0; i--)
            {
                // Shifts the histories and commits the new coefficients. This must come before the
                // predictions below, which read indices 1 and up.
                s.D[i] = s.D[i - 1];
                s.B[i] = s.Bp[i];
            }
            for (int i = 2; i > 0; i--)
            {
                s.R[i] = s.R[i - 1];
                s.P[i] = s.P[i - 1];
                s.A[i] = s.Ap[i];
            }

            // FILTEP, FILTEZ, PREDIC
            wd1 = (s.A[1] * Saturate(s.R[1] + s.R[1])) >> 15;
            wd2 = (s.A[2] * Saturate(s.R[2] + s.R[2])) >> 15;
            s.Sp = Saturate(wd1 + wd2);
            s.Sz = 0;
            for (int i = 6; i > 0; i--)
            {
                s.Sz += (s.B[i] * Saturate(s.D[i] + s.D[i])) >> 15;
            }
            s.Sz = Saturate(s.Sz);
            s.S = Saturate(s.Sp + s.Sz);
        }

        private static int Scale(int nb, int shift)
        {
            // Bits 6-10 of nb pick the Ilb entry, and nb >> 11 sets the shift, which turns into a
            // left shift when negative. For example, nb 0 with shift 8 gives 2048 >> 8 = 8, times
            // 4 = 32.
            int wd1 = (nb >> 6) & 31;
            int wd2 = shift - (nb >> 11);
            int wd3 = (wd2 < 0) ? (Ilb[wd1] << -wd2) : (Ilb[wd1] >> wd2);
            return wd3 << 2;
        }

        private static int Clamp(int nb, int max)
        {
            // Clamps to the range 0..max.
            return nb < 0 ? 0 : (nb > max ? max : nb);
        }

        private static int Limit(int value)
        {
            // Clamps to 15-bit signed values.
            return value > 16383 ? 16383 : (value < -16384 ? -16384 : value);
        }

        private static int Saturate(int value)
        {
            return value > short.MaxValue ? short.MaxValue : (value < short.MinValue ? short.MinValue : value);
        }
    }
}
