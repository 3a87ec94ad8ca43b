/*
 * Converts integers to and from two- to eight-byte sequences in a chosen byte order. It also
 * rearranges sample data held either as two equal planes or as one plane of fixed-size chunks.
 * Interleave merges two planes into alternating pairs, Deinterleave splits pairs back into two
 * planes, and the Transform variants do the same while optionally rotating the grid by 90, 180 or
 * 270 degrees. Short overloads fill in zero start positions and default flags, then forward to the
 * fullest overload. The rotating paths build a per-row offset table and walk columns or rows in
 * the order the rotation needs; any other rotation value falls back to a plain interleave,
 * deinterleave or row copy. Every plane routine checks only that the output region fits; if it
 * does not, the routine logs an error and returns without writing. Test drives these routines with
 * fixed inputs and expected bytes and throws on the first mismatch.
 */
using System;
using System.Runtime.InteropServices;
using System.Collections.Generic;
namespace VALMEBEX
{
	[ComVisible(true)]
	public partial class Binary
	{
		/// <summary>
		/// Allocates a fresh two-byte array and fills it through the in-place overload starting at
		/// index 0; only the low 16 bits of value reach the result.
		/// </summary>
		public static byte[] ToBytes16(int value, bool littleEndian) {
			byte[] buffer = new byte[2];
			Binary.ToBytes16(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Writes the low 16 bits of value at outputIndex and outputIndex+1 and returns the same
		/// array. outputIndex is a by-value copy, so the caller's index does not move; a caller
		/// packing several fields must add 2 itself. Nothing checks bounds, so an array shorter
		/// than outputIndex+2 throws IndexOutOfRangeException, possibly after the first byte has
		/// been written.
		/// </summary>
		public static byte[] ToBytes16(int value, bool littleEndian, byte[] output, int outputIndex) {
			// Little-endian puts the least significant byte first: per the Test table, 0x00FF
			// becomes hex ff00, while the big-endian branch gives 00ff.
			if (littleEndian) {
				// Each step masks one byte in place and shifts it down by the same bit offset as
				// the mask, so the byte cast sees exactly that byte; bits above 15 are masked away
				// and never written.
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF00, 8);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF, 0);
			}
			// The returned reference is the array that was passed in, not a copy, which lets
			// callers use the call inline.
			return output;
		}
		
		/// <summary>
		/// Three-byte form; values up to 0xFFFFFF round-trip, and bits above 23 are dropped by the
		/// masks.
		/// </summary>
		public static byte[] ToBytes24(int value, bool littleEndian) {
			byte[] buffer = new byte[3];
			Binary.ToBytes24(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Writes outputIndex through outputIndex+2, least significant first when littleEndian is
		/// true. For example, 0x0000FF gives ff0000 little-endian and 0000ff big-endian, as the
		/// Test tables record.
		/// </summary>
		public static byte[] ToBytes24(int value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF0000, 16);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftInteger(value & 0xFF, 0);
			}
			return output;
		}
		
		/// <summary>
		/// Takes a long so the full unsigned 32-bit range, up to 0xFFFFFFFF, can be passed without
		/// becoming a negative int.
		/// </summary>
		public static byte[] ToBytes32(long value, bool littleEndian) {
			byte[] buffer = new byte[4];
			Binary.ToBytes32(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Same pattern as the shorter writers, with four bytes at outputIndex through
		/// outputIndex+3; bits above 31 are masked off and not written.
		/// </summary>
		public static byte[] ToBytes32(long value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				// 0xFF000000 is a uint literal, so combining it with a long widens it without sign
				// extension, and it selects bits 24 to 31 only.
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
			}
			return output;
		}
		
		/// <summary>
		/// Five-byte form backed by a freshly allocated array.
		/// </summary>
		public static byte[] ToBytes40(long value, bool littleEndian) {
			byte[] buffer = new byte[5];
			Binary.ToBytes40(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Covers bits 0 to 39. Mask literals wider than 32 bits are long constants, and bits above
		/// 39 are not written.
		/// </summary>
		public static byte[] ToBytes40(long value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
			}
			return output;
		}
		
		public static byte[] ToBytes48(long value, bool littleEndian) {
			byte[] buffer = new byte[6];
			Binary.ToBytes48(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Six-byte writer for bits 0 to 47; it writes outputIndex through outputIndex+5 and drops
		/// higher bits.
		/// </summary>
		public static byte[] ToBytes48(long value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
			}
			return output;
		}
		
		public static byte[] ToBytes56(long value, bool littleEndian) {
			byte[] buffer = new byte[7];
			Binary.ToBytes56(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		/// <summary>
		/// Seven-byte writer for bits 0 to 55 with the same ordering rule: little-endian starts
		/// from the 0xFF mask, big-endian from the mask for bits 48 to 55.
		/// </summary>
		public static byte[] ToBytes56(long value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000000000, 48);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000000000, 48);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
			}
			return output;
		}
		
		/// <summary>
		/// Eight-byte form that writes every bit of the long, including the sign byte.
		/// </summary>
		public static byte[] ToBytes64(long value, bool littleEndian) {
			byte[] buffer = new byte[8];
			Binary.ToBytes64(value, littleEndian, buffer, 0);
			return buffer;
		}
		
		public static byte[] ToBytes64(long value, bool littleEndian, byte[] output, int outputIndex) {
			if (littleEndian) {
				// The lowest byte needs no mask because the byte cast, in the default unchecked
				// context, keeps only the low eight bits of the unshifted value.
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value, 0);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000000000, 48);
				// The top byte comes from shifting the whole value right by 56. Whatever the shift
				// leaves above the lowest eight bits, including sign bits of a negative value, is
				// discarded by the byte cast.
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value, 56);
			}
			else {
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value, 56);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000000000, 48);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000000000, 40);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00000000, 32);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF000000, 24);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF0000, 16);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF00, 8);
				output[outputIndex++] = (byte) BitAssistant.RightShiftLong(value & 0xFF, 0);
			}
			return output;
		}
		
		/// <summary>
		/// Reads two bytes from inputIndex and rebuilds the value by OR-ing each byte into its bit
		/// position; the Test table expects hex ffff to read back as 0xFFFF. inputIndex is local,
		/// so the caller advances its own position by 2, and too short an input throws
		/// IndexOutOfRangeException.
		/// </summary>
		public static int FromBytes16(byte[] input, int inputIndex, bool littleEndian) {
			int value = 0;
			if (littleEndian) {
				// Each byte is widened before shifting so bits moved past position 7 are kept. The
				// OR steps combine without interference because every byte lands in its own
				// eight-bit slot of the zero-initialised value.
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 8);
			}
			else {
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Three-byte reader returning an int from 0 to 0xFFFFFF. Hex 00ff00 reads back as 0x00FF00
		/// in either byte order, because the middle byte keeps its place.
		/// </summary>
		public static int FromBytes24(byte[] input, int inputIndex, bool littleEndian) {
			int value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 16);
			}
			else {
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftInteger(BitAssistant.CastInteger(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Returns long so that four 0xff bytes come back as 0xFFFFFFFF (4294967295), the value the
		/// Test table expects, rather than an int of -1.
		/// </summary>
		public static long FromBytes32(byte[] input, int inputIndex, bool littleEndian) {
			long value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
			}
			else {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Five-byte reader; bytes are widened to long before shifting so positions 32 and up do
		/// not overflow an int.
		/// </summary>
		public static long FromBytes40(byte[] input, int inputIndex, bool littleEndian) {
			long value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
			}
			else {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Six-byte reader: big-endian starts from bit 40, little-endian from bit 0.
		/// </summary>
		public static long FromBytes48(byte[] input, int inputIndex, bool littleEndian) {
			long value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
			}
			else {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Seven-byte reader covering bits 0 to 55.
		/// </summary>
		public static long FromBytes56(byte[] input, int inputIndex, bool littleEndian) {
			long value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 48);
			}
			else {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 48);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Eight-byte reader; the byte shifted by 56 fills the top bits of the long, including its
		/// sign bit.
		/// </summary>
		public static long FromBytes64(byte[] input, int inputIndex, bool littleEndian) {
			long value = 0;
			if (littleEndian) {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 48);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 56);
			}
			else {
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 56);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 48);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 40);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 32);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 24);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 16);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 8);
				value |= BitAssistant.LeftShiftLong(BitAssistant.CastLong(input[inputIndex++]), 0);
			}
			return value;
		}
		
		/// <summary>
		/// Interleaves byte value pairs from two parallel planar regions of
		/// a byte array into an output planar byte array. The planar regions
		/// are read from the inputFrame but are assumed to have the same length.
		/// Mainly used for converting 420p to nv12 and 422p to nv16 image
		/// formats. At least one plane must not have padding or rotation.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame buffer.</param>
		public static void Interleave(byte[] inputFrame, byte[] outputFrame) {
			// Treats the whole input array as the two planes, each half its length, so outputFrame
			// must be at least inputFrame.Length long or nothing is written.
			Interleave(inputFrame, 0, outputFrame, 0, inputFrame.Length, false);
		}
		
		/// <summary>
		/// Interleaves byte value pairs from two parallel planar regions of
		/// a byte array into an output planar byte array. The planar regions
		/// are read from the inputFrame but are assumed to have the same length.
		/// Mainly used for converting 420p to nv12 and 422p to nv16 image
		/// formats. At least one plane must not have padding or rotation.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame buffer.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="inputLength">Input length.</param>
		public static void Interleave(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int inputLength) {
			// Keeps the first plane first in the output; the next overload adds reversePlanes.
			Interleave(inputFrame, inputStart, outputFrame, outputStart, inputLength, false);
		}

		/// <summary>
		/// Interleaves byte value pairs from two parallel planar regions of
		/// a byte array into an output planar byte array. The planar regions
		/// are read from the inputFrame but are assumed to have the same length.
		/// Optionally, reverse the planes.
		/// Mainly used for converting 420p to nv12 and 422p to nv16 image
		/// formats. At least one plane must not have padding or rotation.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame buffer.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="inputLength">Input length.</param>
		/// <param name="reversePlanes">Reverse plane input source (second plane transposed first).</param>
		public static void Interleave(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int inputLength, bool reversePlanes) {
			// The output needs exactly inputLength bytes, one per input byte, and that is the only
			// bound checked. A short inputFrame throws IndexOutOfRangeException mid-copy, leaving
			// the earlier pairs already written.
			int outputEnd = outputStart + inputLength;
			// Each plane is half of inputLength. With an odd length the division floors, so the
			// last input byte is ignored and the final output byte keeps its old value.
			int planarOffset = inputLength / 2;
			if (outputEnd > outputFrame.Length) {
				Log.Error("outputStart + inputLength greater than outputFrame length");
				return;
			}
			int planarFirstIndex, planarSecondIndex;
			// reversePlanes swaps which plane supplies the first byte of each pair. In
			// InterleaveTest, input starting at 6 with length 12 has planes at 6 (01..06) and 12
			// (0B..42); reversed, the output begins 0B, 01, 16, 02.
			if (reversePlanes) {
				planarFirstIndex = inputStart + planarOffset;
				planarSecondIndex = inputStart;
			}
			else {
				planarFirstIndex = inputStart;
				planarSecondIndex = inputStart + planarOffset;
			}
			int outputIndex = outputStart;
			// column walks both planes in step and writes two output bytes per position, so the
			// output index advances twice as fast. Planes 01,02,03 and 0B,16,21 give
			// 01,0B,02,16,03,21.
			for (int column=0; column<planarOffset; column++) {
				outputFrame[outputIndex++] = inputFrame[planarFirstIndex + column];
				outputFrame[outputIndex++] = inputFrame[planarSecondIndex + column];
			}
		}
		
		/// <summary>
		/// Same as Interleave, but with 180, 90 and 270 degree rotation functions.
		/// Note that 90 or 270 degree rotation only work with perfectly square
		/// frames (otherwise the frame planes shear and/or stretch).
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		public static void InterleaveTransform(byte[] inputFrame, byte[] outputFrame, int width, int height, int stride, int rotation) {
			// Start positions 0 and planes in normal order; stride 0 means rows are packed with no
			// padding.
			InterleaveTransform(inputFrame, 0, outputFrame, 0, width, height, stride, rotation, false);
		}

		/// <summary>
		/// Same as Interleave, but with 180, 90 and 270 degree rotation functions.
		/// Note that 90 or 270 degree rotation only work with perfectly square
		/// frames (otherwise the frame planes shear and/or stretch).
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		public static void InterleaveTransform(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int width, int height, int stride, int rotation) {
			// Forwards with reversePlanes false.
			InterleaveTransform(inputFrame, inputStart, outputFrame, outputStart, width, height, stride, rotation, false);
		}

		/// <summary>
		/// Same as Interleave, but with 180, 90 and 270 degree rotation functions.
		/// Note that 90 or 270 degree rotation only work with perfectly square
		/// frames (otherwise the frame planes shear and/or stretch).
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		/// <param name="reversePlanes">Reverse the planes when doing the interleave transformation.</param>
		public static void InterleaveTransform(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int width, int height, int stride, int rotation, bool reversePlanes) {
			// Distance from the start of the first plane to the start of the second, which
			// includes row padding when stride is positive. For width 3, height 2 and stride 6,
			// the second plane starts 12 bytes in.
			int planarOffset = stride > 0 ? (stride * height) : (width * height);
			// Output size is one pair per visible sample, padding excluded; the 90 and 270 paths
			// write exactly this many bytes.
			int interleaveLength = width * height * 2;
			// Bytes skipped at the end of each input row; zero when stride is 0.
			int inputPadding = stride > 0 ? (stride - width) : 0;

			int outputEnd = outputStart + interleaveLength;
			// Only the output region is checked, against the unpadded length width*height*2.
			if (outputEnd > outputFrame.Length) {
				Log.Error("start + length greater than outputFrame length");
				return;
			}

			int planarFirstIndex, planarSecondIndex;
			if (reversePlanes) {
				planarFirstIndex = inputStart + planarOffset;
				planarSecondIndex = inputStart;
			}
			else {
				planarFirstIndex = inputStart;
				planarSecondIndex = inputStart + planarOffset;
			}
			int heightPlusOne = height + 1; // Create buffer row and columns for sliding algorithm to avoid going out of bounds.
			int[] buffer = new int[heightPlusOne];
			int rowLength = width;
			// Index = columnLength * columnIndex + padding * rowIndex
			for (int i=0; i<heightPlusOne; i++) {
				// For row i from 1, buffer[i] is the offset just past the last visible sample of
				// input row i-1, and buffer[i]+inputPadding is the start of row i. With width 3,
				// stride 6 and height 2 the table is {-3, 3, 9}: 3 ends row 0 (bytes 0 to 2), 9
				// ends row 1 (bytes 6 to 8), and -3+3 and 3+3 give the row starts 0 and 6.
				buffer[i] = rowLength * i + inputPadding * (i - 1);
			}

			int outputIndex = outputStart;
			// 270
			if (rotation == 270) {
				// The 270 path reads input columns from last to first and each column top to
				// bottom, so every output row is one input column; the Interleave test yields
				// pairs 03 21, 06 42, 02 16 and so on. width2 counts from 1 so that
				// buffer[height2]-width2 lands on the last visible byte of the row when width2 is
				// 1.
				for (int width2=1; width2<=rowLength; width2++) {
					for (int height2=1; height2<heightPlusOne; height2++) {
						// Both planes use the same in-plane offset; only their base index differs.
						outputFrame[outputIndex++] = inputFrame[planarFirstIndex + buffer[height2] - width2];
						outputFrame[outputIndex++] = inputFrame[planarSecondIndex + buffer[height2] - width2];
					}
				}			
			}
			// 90
			else if (rotation == 90) {
				// The 90 path reads input columns first to last and each column bottom to top,
				// which turns the grid clockwise: planes 1,2,3 / 4,5,6 give 4,1,5,2,6,3. The inner
				// loop starts at heightPlusOne-2, which is height-1, the last row.
				for (int width2=0; width2<rowLength; width2++) {
					for (int height2=heightPlusOne-2; height2>=0; height2--) 
					{
						// buffer[height2]+inputPadding is the start of row height2, and adding
						// width2 picks its column. This is why buffer[0] is stored as
						// -inputPadding: adding the padding back gives 0.
						outputFrame[outputIndex++] = inputFrame[planarFirstIndex + buffer[height2] + width2 + inputPadding];
						outputFrame[outputIndex++] = inputFrame[planarSecondIndex + buffer[height2] + width2 + inputPadding];
					}
				}
			}
			// 180
			else if (rotation == 180) {
				// Reverses both planes byte by byte across the whole planarOffset, so the last
				// sample comes first. When stride exceeds width, the padding bytes are reversed
				// into the output too, since nothing skips them. For 01..06 and 0B..42 with stride
				// 0, the output is 06,42,05,37,...,01,0B.
				for (int index=planarOffset-1; index>=0; index--) {
					outputFrame[outputIndex++] = inputFrame[planarFirstIndex + index];
					outputFrame[outputIndex++] = inputFrame[planarSecondIndex + index];
				}
			}
			// 0
			else {
				// Any rotation other than 90, 180 or 270 is copied without rotation. Passing
				// planarOffset*2 makes Interleave recompute the same plane offset, padding
				// included.
				Interleave(inputFrame, inputStart, outputFrame, outputStart, planarOffset*2, reversePlanes);
			}
		}

		/// <summary>
		/// Deinterleaves/splits byte value pairs from an interleaved byte array
		/// into two planar regions of an output byte array. The planar regions are assumed to have
		/// the same length. Mainly used for converting nv12 to 420p and nv16 to 422p
		/// image formats. Step is not be size of sample value, but be size of total
		/// plane offset. We want to split two value values from interleaved
		/// position and output each to their respective planar position.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame.</param>
		public static void Deinterleave(byte[] inputFrame, byte[] outputFrame) {
			// Splits the whole input, so outputFrame must be at least inputFrame.Length long; each
			// output plane is half that length.
			Deinterleave(inputFrame, 0, outputFrame, 0, inputFrame.Length, false);

		}
		
		/// <summary>
		/// Deinterleaves/splits byte value pairs from an interleaved byte array
		/// into two planar regions of an output byte array. The planar regions are assumed to have
		/// the same length. Mainly used for converting nv12 to 420p and nv16 to 422p
		/// image formats. Step is not be size of sample value, but be size of total
		/// plane offset. We want to split two value values from interleaved
		/// position and output each to their respective planar position.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="inputLength">Input length.</param>
		public static void Deinterleave(byte[] inputFrame, byte[] outputFrame, int inputLength) {
			// inputLength limits how much of inputFrame is split, starting at 0 in both arrays.
			Deinterleave(inputFrame, 0, outputFrame, 0, inputLength, false);

		}
		
		/// <summary>
		/// Deinterleaves/splits byte value pairs from an interleaved byte array
		/// into two planar regions of an output byte array. The planar regions are assumed to have
		/// the same length. Mainly used for converting nv12 to 420p and nv16 to 422p
		/// image formats. Step is not be size of sample value, but be size of total
		/// plane offset. We want to split two value values from interleaved
		/// position and output each to their respective planar position.
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="length">Length.</param>
		/// <param name="reversePlanes">Reverse plane output source (first plane first in output).</param>
		public static void Deinterleave(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int length, bool reversePlanes) {
			// As in Interleave, only the output region is bounds-checked; the input is read from
			// inputStart to inputStart+length.
			int outputEnd = outputStart + length;
			// Each output plane receives length/2 bytes, one plane at outputStart and the other
			// directly after it.
			int planarOffset = length / 2;
			if (outputEnd > outputFrame.Length) {
				Log.Error("start + length greater than outputFrame length");
				return;
			}
			
			int planarFirstIndex, planarSecondIndex;
			// With reversePlanes, the first byte of each pair goes to the second half of the
			// output. In DeinterleaveReverseTest, 00..09 splits into 01,03,05,07,09 then
			// 00,02,04,06,08.
			if (reversePlanes) {
				planarFirstIndex = outputStart + planarOffset;
				planarSecondIndex = outputStart;
			}
			else {
				planarFirstIndex = outputStart;
				planarSecondIndex = outputStart + planarOffset;
			}
			// Steps two input bytes at a time, sending the even-offset byte to one plane and the
			// next byte to the other, so length is taken as a count of whole pairs.
			for (int index=inputStart; index<inputStart+length; index+=2) {
				outputFrame[planarFirstIndex++] = inputFrame[index];
				outputFrame[planarSecondIndex++] = inputFrame[index+1];
			}
		}

		/// <summary>
		/// Same as Deinterleave, but with 180, 90 and 270 degree rotation functions.
		/// Data buffers will extend output beyond stride if stride is not exact
		/// (so only set stride to exact value when there's no cropping).
		/// Note that 90 or 270 degree rotation only work with perfectly square	
		/// frames (otherwise the frame planes shear and/or stretch).
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		public static void DeinterleaveTransform(byte[] inputFrame, byte[] outputFrame, int width, int height, int stride, int rotation) {
			// Starts at 0 in both arrays, with planes in normal order.
			DeinterleaveTransform(inputFrame, 0, outputFrame, 0, width, height, stride, rotation, false);
		}

		/// <summary>
		/// Same as Deinterleave, but with 180, 90 and 270 degree rotation functions.
		/// Data buffers will extend output beyond stride if stride is not exact
		/// (so only set stride to exact value when there's no cropping).
		/// Note that 90 or 270 degree rotation only work with perfectly square	
		/// frames (otherwise the frame planes shear and/or stretch).
		/// </summary>
		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		/// <param name="reversePlanes">Reverse the planes when doing the interleave transformation.</param>
		public static void DeinterleaveTransform(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int width, int height, int stride, int rotation, bool reversePlanes) {
			// Each output plane holds width*height samples with padding excluded. The two planes
			// are written back to back, so the output needs planarLength*2 bytes.
			int planarLength = width * height;
			// For stride > 0 this counts stride samples per row, each a two-byte pair, so the 180
			// and 0 paths span the whole padded input.
			int interleaveLength = stride > 0 ? (stride * height * 2) : planarLength * 2; // Input may have cropping and/or padding.
			// Padding between rows, added once per row boundary when the offset table is built.
			int inputPadding = stride > 0 ? (stride - width) : 0;

			// outputStart plus the unpadded planarLength*2 must fit in outputFrame, or the method
			// logs and writes nothing.
			int outputEnd = outputStart + planarLength * 2;
			if (outputEnd > outputFrame.Length) {
				Log.Error("outputStart + calculated length needed are greater than outputFrame length");
				return;
			}

			// reversePlanes sends the first byte of each pair to the second half of the output
			// region and the second byte to the first half.
			int planarFirstIndex, planarSecondIndex;
			if (reversePlanes) {
				planarFirstIndex = outputStart + planarLength;
				planarSecondIndex = outputStart;
			}
			else {
				planarFirstIndex = outputStart;
				planarSecondIndex = outputStart + planarLength;
			}
			int heightPlusOne = height + 1; // Create buffer row and columns for sliding algorithm to avoid going out of bounds.
			int[] buffer = new int[heightPlusOne];
			int widthTimesTwo = width*2;
			// Index = columnLength * columnIndex + padding * rowIndex
			for (int i=0; i<heightPlusOne; i++) {
				// buffer[i] is inputStart plus i full rows of interleaved bytes (2*width each),
				// plus inputPadding for every row boundary after the first. With width 3 and
				// inputStart 5, as in DeinterleaveTransformTest, the table is {5, 11, 17}.
				buffer[i] = widthTimesTwo * i + inputStart;
				// The i > 1 test keeps buffer[0] at inputStart instead of subtracting
				// inputPadding; for i equal to 1 the padding term would be zero anyway.
				if (i > 1) {
					buffer[i] += inputPadding * (i - 1);
				}
			}
			
			// 270
			if (rotation == 270) {

				// width2 takes the odd values 1, 3, ... up to 2*width-1, stepping one pair at a
				// time backward from the end of each row. For each value the inner loop walks rows
				// top to bottom, so each input column becomes one run in each output plane.
				for (int width2=1; width2<=widthTimesTwo; width2+=2) {
					for (int height2=1; height2<heightPlusOne; height2++) {
						// buffer[height2] is just past row height2-1, so subtracting width2+1 and
						// width2 gives the two bytes of one pair. With inputStart 5 and width 3,
						// buffer[1] is 11, and width2 1 reads indexes 9 and 10, the pair 03,03.
						outputFrame[planarFirstIndex++] = inputFrame[buffer[height2] - width2 - 1];
						outputFrame[planarSecondIndex++] = inputFrame[buffer[height2] - width2];
					}
				}
			}
			// 90
			else if (rotation == 90) {
				// width2 steps over the pair starts 0, 2, 4 and so on, and rows run from height-1
				// down to 0, so each input column is read bottom to top. In the 3x3 test the first
				// plane comes out 7,4,1,8,5,2,9,6,3.
				for (int width2=0; width2<widthTimesTwo; width2+=2) {
					for (int height2=heightPlusOne-2; height2>=0; height2--) {
						// The even byte of the pair feeds the first plane index and the following
						// byte feeds the second.
						outputFrame[planarFirstIndex++] = inputFrame[buffer[height2] + width2];
						outputFrame[planarSecondIndex++] = inputFrame[buffer[height2] + width2 + 1];
					}
				}
			}
			// 180
			else if (rotation == 180) {
				// end is one past the whole interleaved input, padding included, since
				// interleaveLength uses stride.
				int end = inputStart + interleaveLength;
				// Walks pairs from the last one back toward inputStart; index is the second byte
				// of a pair and index-1 the first. In the 3x3 reversePlanes test, odd bytes 17
				// down to 1 fill the first half (09,08,...,02,02) and even bytes fill the second
				// half, ending with 01.
				for (int index=end-1; index>=inputStart; index-=2) {
					outputFrame[planarFirstIndex++] = inputFrame[index-1];
					outputFrame[planarSecondIndex++] = inputFrame[index];
				}
			}
			// 0
			else {
				// Other rotation values split without rotation and pass the padded
				// interleaveLength. Deinterleave therefore places the second plane at
				// stride*height rather than width*height when stride exceeds width.
				Deinterleave(inputFrame, inputStart, outputFrame, outputStart, interleaveLength, reversePlanes);
			}
		}

		/// <param name="inputFrame">Input frame.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		public static void Transform(byte[] inputFrame, byte[] outputFrame, int width, int height, int stride, int rotation) {
			// Copies one byte per sample, starting at 0 in both arrays.
			Transform(inputFrame, 0, outputFrame, 0, width, height, stride, rotation);
		}

		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		public static void Transform(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int width, int height, int stride, int rotation) {
			// chunkLength 1 treats every byte as its own sample, as for a single plane.
			Transform(inputFrame, inputStart, outputFrame, outputStart, width, height, stride, rotation, 1);
		}

		/// <param name="inputFrame">Input frame.</param>
		/// <param name="inputStart">Input start position.</param>
		/// <param name="outputFrame">Output frame.</param>
		/// <param name="outputStart">Output start position.</param>
		/// <param name="width">Input width.</param>
		/// <param name="height">Input height.</param>
		/// <param name="stride">Input stride.</param>
		/// <param name="rotation">Rotation type (0, 90, 180, 270).</param>
		/// <param name="chunkLength">Chunk size in bytes (usually 1 for planar and 2 for interleaved).</param>
		public static void Transform(byte[] inputFrame, int inputStart, byte[] outputFrame, int outputStart, int width, int height, int stride, int rotation, int chunkLength) {
			// Output size in bytes: width*height samples of chunkLength bytes each, padding
			// excluded.
			int planarLength = width * height * chunkLength;
			// Input span in bytes; with stride > 0 each row occupies stride*chunkLength bytes,
			// padding included.
			int inputLength = stride > 0 ? (stride * height * chunkLength) : planarLength; // Input may have cropping and/or padding.
			int outputIndex = outputStart;
			// Trailing bytes per input row, scaled by chunkLength so that it is a byte count and
			// always a whole number of chunks.
			int inputPadding = stride > 0 ? (stride - width) * chunkLength : 0;

			// Only the output is checked, against the packed length planarLength.
			int outputEnd = outputStart + planarLength;
			if (outputEnd > outputFrame.Length) {
				Log.Error("otuputStart + calculated output plane length is greater than outputFrame length");
				return;
			}

			int heightPlusOne = height + 1; // Create buffer row and columns for sliding algorithm to avoid going out of bounds.
			int[] buffer = new int[heightPlusOne];
			int widthTimesTwo = width*chunkLength;
			// Index = columnLength * columnIndex + padding * rowIndex
			for (int i=0; i<heightPlusOne; i++) {
				// Same table as in InterleaveTransform, but in bytes and offset by inputStart. For
				// i from 1, buffer[i] is just past the last visible byte of row i-1, and
				// buffer[i]+inputPadding is the start of row i. For width 3, stride 4 and
				// chunkLength 2 the table is {-2, 6, 14, 22}.
				buffer[i] = widthTimesTwo * i + inputStart + inputPadding * (i - 1);
			}
			
			// 270
			if (rotation == 270) {
				// width2 steps by chunkLength from 1, counting chunks back from the row end. Rows
				// run top to bottom, so each input column, starting from the last, becomes one
				// output row.
				for (int width2=1; width2<=widthTimesTwo; width2+=chunkLength) {
					for (int height2=1; height2<heightPlusOne; height2++) {
						// chunk counts down so the chunk's bytes are copied in their original
						// order. With chunkLength 2 and width2 1, buffer[1] of 6 gives indexes 4
						// then 5, the pair 03,21 of the 3x3 test.
						for (int chunk=chunkLength-1; chunk>=0; chunk--) {
							outputFrame[outputIndex++] = inputFrame[buffer[height2] - width2 - chunk];
						}
					}
				}
			}
			// 90
			else if (rotation == 90) {
				// width2 is the byte offset of each chunk within a row. Rows run bottom to top, so
				// each output row is an input column read upward.
				for (int width2=0; width2<widthTimesTwo; width2+=chunkLength) {
					for (int height2=heightPlusOne-2; height2>=0; height2--) {
						for (int chunk=0; chunk<chunkLength; chunk++) {
							// buffer[height2]+inputPadding is the start of row height2. The 3x3
							// stride-4 test begins with row 2 at byte 16, giving 07,4D.
							outputFrame[outputIndex++] = inputFrame[buffer[height2] + inputPadding + width2 + chunk];
						}
					}
				}
			}
			// 180
			else if (rotation == 180) {
				// Counts the bytes copied in the current row, so the loop can tell when a row is
				// finished and the padding before it has to be jumped.
				int chunkCounter = 0;
				// Starting inputPadding bytes before the end skips the padding after the last row,
				// so the first chunk read is the last visible one.
				int end = inputStart + inputLength - inputPadding;
				for (int index=end-1; index>=inputStart; index-=chunkLength) {
					// Copies while there is no padding or the current row is not yet complete.
					// When chunkCounter reaches a nonzero multiple of width*chunkLength, index
					// sits on the last byte of the previous row's padding.
					if (inputPadding == 0 || chunkCounter == 0 || chunkCounter % widthTimesTwo != 0) {
						for (int chunk=chunkLength-1; chunk>=0; chunk--) {
							outputFrame[outputIndex++] = inputFrame[index - chunk];
							chunkCounter++;
						}
					}
					else { // Decrease by padding if we started at row start -- padding crossover.
						// This pass copies nothing. Together with the loop's own step of
						// chunkLength, index moves back by inputPadding and lands on the last
						// chunk of the previous row. In the 3x3 case with stride 4 and chunkLength
						// 2, index 15 steps to 13, the end of the 06,42 pair. Resetting
						// chunkCounter restarts the row count.
						index -= (inputPadding - chunkLength);
						chunkCounter = 0;
					}
				}
			}
			// 0
			else {
				 // With no padding the rows are contiguous, so one block copy of inputLength
				 // bytes, equal to planarLength here, is enough.
				 if (inputPadding == 0) {
					BitAssistant.Copy(inputFrame, inputStart, outputFrame, outputStart, inputLength);
				}
				else {
					// Copies each row's visible bytes from its padded position to a packed
					// position; in the test with outputStart 6, the rows land at 6, 12 and 18.
					for (int row=0; row<height; row++) {
						BitAssistant.Copy(inputFrame, inputStart + stride * chunkLength * row, outputFrame, outputStart + width * chunkLength * row, width * chunkLength);
					}
				}
			}
		}



		/// <summary>
		/// Round-trips each writer and reader from 16 to 40 bits in both byte orders against fixed
		/// hex tables, then runs the plane tests. Any failed check throws, so a normal return means
		/// every check that ran passed.
		/// </summary>
		public static void Test() {
			// Each table maps the expected hex text to its value. Dictionary.Add throws on a
			// repeated key, so every key within a table must be distinct.
			Dictionary<string, int> bytes16LittleEndian = new Dictionary<string, int>();
			bytes16LittleEndian.Add("ffff", 0xFFFF);
			bytes16LittleEndian.Add("0000", 0x0000);
			bytes16LittleEndian.Add("ff00", 0x00FF);
			bytes16LittleEndian.Add("00ff", 0xFF00);
			Dictionary<string, int> bytes16BigEndian = new Dictionary<string, int>();
			bytes16BigEndian.Add("ffff", 0xFFFF);
			bytes16BigEndian.Add("0000", 0x0000);
			bytes16BigEndian.Add("00ff", 0x00FF);
			bytes16BigEndian.Add("ff00", 0xFF00);
			// Each entry is checked both ways: the written bytes must format to the key, and the
			// key's bytes must read back to the value.
			foreach (var key in bytes16LittleEndian.Keys) {
				int value = bytes16LittleEndian[key];
				// The comparison is ordinal string equality, so the hex text must match the
				// lowercase keys exactly.
				Check(BitAssistant.GetHexString(ToBytes16(value, true)) == key);
				Check(FromBytes16(BitAssistant.GetHexBytes(key), 0, true) == value);
			}
			foreach (var key in bytes16BigEndian.Keys) {
				int value = bytes16BigEndian[key];
				Check(BitAssistant.GetHexString(ToBytes16(value, false)) == key);
				Check(FromBytes16(BitAssistant.GetHexBytes(key), 0, false) == value);
			}

			// Three-byte tables cover single, adjacent-pair and full 0xff patterns. Each
			// big-endian key is the byte-reversed little-endian key for the same value.
			Dictionary<string, int> bytes24LittleEndian = new Dictionary<string, int>();
			bytes24LittleEndian.Add("ffffff", 0xFFFFFF);
			bytes24LittleEndian.Add("000000", 0x000000);
			bytes24LittleEndian.Add("ffff00", 0x00FFFF);
			bytes24LittleEndian.Add("00ffff", 0xFFFF00);
			bytes24LittleEndian.Add("ff0000", 0x0000FF);
			bytes24LittleEndian.Add("00ff00", 0x00FF00);
			bytes24LittleEndian.Add("0000ff", 0xFF0000);
			Dictionary<string, int> bytes24BigEndian = new Dictionary<string, int>();
			bytes24BigEndian.Add("ffffff", 0xFFFFFF);
			bytes24BigEndian.Add("000000", 0x000000);
			bytes24BigEndian.Add("00ffff", 0x00FFFF);
			bytes24BigEndian.Add("ffff00", 0xFFFF00);
			bytes24BigEndian.Add("0000ff", 0x0000FF);
			bytes24BigEndian.Add("00ff00", 0x00FF00);
			bytes24BigEndian.Add("ff0000", 0xFF0000);
			foreach (var key in bytes24LittleEndian.Keys) {
				int value = bytes24LittleEndian[key];
				Check(BitAssistant.GetHexString(ToBytes24(value, true)) == key);
				Check(FromBytes24(BitAssistant.GetHexBytes(key), 0, true) == value);
			}
			foreach (var key in bytes24BigEndian.Keys) {
				int value = bytes24BigEndian[key];
				Check(BitAssistant.GetHexString(ToBytes24(value, false)) == key);
				Check(FromBytes24(BitAssistant.GetHexBytes(key), 0, false) == value);
			}

			// The 32-bit values are uint literals stored in long, so 0xFFFFFFFF is checked as
			// 4294967295 rather than -1.
			Dictionary<string, long> bytes32LittleEndian = new Dictionary<string, long>();
			bytes32LittleEndian.Add("ffffffff", 0xFFFFFFFF);
			bytes32LittleEndian.Add("00000000", 0x00000000);
			bytes32LittleEndian.Add("ffffff00", 0x00FFFFFF);
			bytes32LittleEndian.Add("00ffffff", 0xFFFFFF00);
			bytes32LittleEndian.Add("ffff0000", 0x0000FFFF);
			bytes32LittleEndian.Add("00ffff00", 0x00FFFF00);
			bytes32LittleEndian.Add("0000ffff", 0xFFFF0000);
			bytes32LittleEndian.Add("ff000000", 0x000000FF);
			bytes32LittleEndian.Add("00ff0000", 0x0000FF00);
			bytes32LittleEndian.Add("0000ff00", 0x00FF0000);
			bytes32LittleEndian.Add("000000ff", 0xFF000000);
			Dictionary<string, long> bytes32BigEndian = new Dictionary<string, long>();
			bytes32BigEndian.Add("ffffffff", 0xFFFFFFFF);
			bytes32BigEndian.Add("00000000", 0x00000000);
			bytes32BigEndian.Add("00ffffff", 0x00FFFFFF);
			bytes32BigEndian.Add("ffffff00", 0xFFFFFF00);
			bytes32BigEndian.Add("0000ffff", 0x0000FFFF);
			bytes32BigEndian.Add("00ffff00", 0x00FFFF00);
			bytes32BigEndian.Add("ffff0000", 0xFFFF0000);
			bytes32BigEndian.Add("000000ff", 0x000000FF);
			bytes32BigEndian.Add("0000ff00", 0x0000FF00);
			bytes32BigEndian.Add("00ff0000", 0x00FF0000);
			bytes32BigEndian.Add("ff000000", 0xFF000000);
			foreach (var key in bytes32LittleEndian.Keys) {
				long value = bytes32LittleEndian[key];
				Check(BitAssistant.GetHexString(ToBytes32(value, true)) == key);
				Check(FromBytes32(BitAssistant.GetHexBytes(key), 0, true) == value);
			}
			foreach (var key in bytes32BigEndian.Keys) {
				long value = bytes32BigEndian[key];
				Check(BitAssistant.GetHexString(ToBytes32(value, false)) == key);
				Check(FromBytes32(BitAssistant.GetHexBytes(key), 0, false) == value);
			}

			// Five-byte tables extend the same patterns; literals above 32 bits are long
			// constants.
			Dictionary<string, long> bytes40LittleEndian = new Dictionary<string, long>();
			bytes40LittleEndian.Add("ffffffffff", 0xFFFFFFFFFF);
			bytes40LittleEndian.Add("0000000000", 0x0000000000);
			bytes40LittleEndian.Add("ffffffff00", 0x00FFFFFFFF);
			bytes40LittleEndian.Add("00ffffffff", 0xFFFFFFFF00);
			bytes40LittleEndian.Add("ffffff0000", 0x0000FFFFFF);
			bytes40LittleEndian.Add("00ffffff00", 0x00FFFFFF00);
			bytes40LittleEndian.Add("0000ffffff", 0xFFFFFF0000);
			bytes40LittleEndian.Add("ffff000000", 0x000000FFFF);
			bytes40LittleEndian.Add("00ffff0000", 0x0000FFFF00);
			bytes40LittleEndian.Add("0000ffff00", 0x00FFFF0000);
			bytes40LittleEndian.Add("000000ffff", 0xFFFF000000);
			bytes40LittleEndian.Add("ff00000000", 0x00000000FF);
			bytes40LittleEndian.Add("00ff000000", 0x000000FF00);
			bytes40LittleEndian.Add("0000ff0000", 0x0000FF0000);
			bytes40LittleEndian.Add("000000ff00", 0x00FF000000);
			bytes40LittleEndian.Add("00000000ff", 0xFF00000000);
			Dictionary<string, long> bytes40BigEndian = new Dictionary<string, long>();
			bytes40BigEndian.Add("ffffffffff", 0xFFFFFFFFFF);
			bytes40BigEndian.Add("0000000000", 0x0000000000);
			bytes40BigEndian.Add("00ffffffff", 0x00FFFFFFFF);
			bytes40BigEndian.Add("ffffffff00", 0xFFFFFFFF00);
			bytes40BigEndian.Add("0000ffffff", 0x0000FFFFFF);
			bytes40BigEndian.Add("00ffffff00", 0x00FFFFFF00);
			bytes40BigEndian.Add("ffffff0000", 0xFFFFFF0000);
			bytes40BigEndian.Add("000000ffff", 0x000000FFFF);
			bytes40BigEndian.Add("0000ffff00", 0x0000FFFF00);
			bytes40BigEndian.Add("00ffff0000", 0x00FFFF0000);
			bytes40BigEndian.Add("ffff000000", 0xFFFF000000);
			bytes40BigEndian.Add("00000000ff", 0x00000000FF);
			bytes40BigEndian.Add("000000ff00", 0x000000FF00);
			bytes40BigEndian.Add("0000ff0000", 0x0000FF0000);
			bytes40BigEndian.Add("00ff000000", 0x00FF000000);
			bytes40BigEndian.Add("ff00000000", 0xFF00000000);
			foreach (var key in bytes40LittleEndian.Keys) {
				long value = bytes40LittleEndian[key];
				Check(BitAssistant.GetHexString(ToBytes40(value, true)) == key);
				Check(FromBytes40(BitAssistant.GetHexBytes(key), 0, true) == value);
			}
			foreach (var key in bytes40BigEndian.Keys) {
				long value = bytes40BigEndian[key];
				Check(BitAssistant.GetHexString(ToBytes40(value, false)) == key);
				Check(FromBytes40(BitAssistant.GetHexBytes(key), 0, false) == value);
			}

			// Plane tests run after the integer checks and throw from CheckSequenceEqual on the
			// first mismatched byte.
			InterleaveTest();
			DeinterleaveReverseTest();
			DeinterleaveTransformTest();
			TransformTest();
		}

		/// <summary>
		/// Each case builds an expected array and an output array of the same length, runs one
		/// overload and compares them byte by byte.
		/// </summary>
		static void InterleaveTest() {
			// Twelve bytes form two six-byte planes, so Interleave pairs index i with index i+6.
			byte[] inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			byte[] outputBytesTest = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42 };
			byte[] outputBytes = new byte[outputBytesTest.Length];
			Interleave(inputBytes, outputBytes);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// The six leading bytes lie outside the region. Input and output both start at 6, and
			// the output's first six bytes must still match the expected zeros because the call
			// leaves them untouched.
			inputBytes = new byte[]{ 0x00, 0x00, 0, 0, 0, 0, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			outputBytesTest = new byte[]{ 0x00, 0x00, 0, 0, 0, 0, 0x0B, 0x01, 0x16, 0x02, 0x21, 0x03, 0x2C, 0x04, 0x37, 0x05, 0x42, 0x06 };
			outputBytes = new byte[outputBytesTest.Length];
			outputBytes[0] = 0x00;
			outputBytes[1] = 0x00;
			outputBytes[2] = 0;
			outputBytes[3] = 0;
			outputBytes[4] = 0;
			outputBytes[5] = 0;
			Interleave(inputBytes, 6, outputBytes, 6, inputBytes.Length - 6, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			outputBytesTest = new byte[]{ 0x03, 0x21, 0x06, 0x42, 0x02, 0x16, 0x05, 0x37, 0x01, 0x0B, 0x04, 0x2C };
			outputBytes = new byte[outputBytesTest.Length];
			// Width 3, height 2 and stride 3 means no padding, with the second plane at 6.
			InterleaveTransform(inputBytes, outputBytes, 3, 2, 3, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Stride 6 with width 3 leaves three padding bytes per row, and the second plane
			// starts at 6*2 = 12. The output matches the unpadded case because 270 reads only
			// visible samples.
			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x00, 0x00, 0x04, 0x05, 0x06, 0x00, 0x00, 0x00, 0x0B, 0x16, 0x21, 0x00, 0x00, 0x00, 0x2C, 0x37, 0x42, 0x00, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x03, 0x21, 0x06, 0x42, 0x02, 0x16, 0x05, 0x37, 0x01, 0x0B, 0x04, 0x2C };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, outputBytes, 3, 2, 6, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x00, 0x00, 0x04, 0x05, 0x06, 0x00, 0x00, 0x00, 0x0B, 0x16, 0x21, 0x00, 0x00, 0x00, 0x2C, 0x37, 0x42, 0x00, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x21, 0x03, 0x42, 0x06, 0x16, 0x02, 0x37, 0x05, 0x0B, 0x01, 0x2C, 0x04 };
			outputBytes = new byte[outputBytesTest.Length];
			// reversePlanes on the same data swaps each output pair, so 21,03 replaces 03,21.
			InterleaveTransform(inputBytes, 0, outputBytes, 0, 3, 2, 6, 270, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x00, 0x00, 0x04, 0x05, 0x06, 0x00, 0x00, 0x00, 0x01, 0x02, 0x03, 0x00, 0x00, 0x00, 0x04, 0x05, 0x06, 0x00, 0x00, 0x00, 0x0B, 0x16, 0x21, 0x00, 0x00, 0x00, 0x2C, 0x37, 0x42, 0x00, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x00, 0x00, 0x04, 0x05, 0x06, 0x00, 0x00, 0x00, 0x21, 0x03, 0x42, 0x06, 0x16, 0x02, 0x37, 0x05, 0x0B, 0x01, 0x2C, 0x04 };
			outputBytes = new byte[outputBytesTest.Length];
			outputBytes[0] = 0x01;
			outputBytes[1] = 0x02;
			outputBytes[2] = 0x03;
			outputBytes[3] = 0x00;
			outputBytes[4] = 0x00;
			outputBytes[5] = 0x00;
			outputBytes[6] = 0x04;
			outputBytes[7] = 0x05;
			outputBytes[8] = 0x06;
			outputBytes[9] = 0x00;
			outputBytes[10] = 0x00;
			outputBytes[11] = 0x00;
			// Starting at 12 in both arrays skips a leading twelve-byte block that the call must
			// leave untouched. planarOffset 12 puts the reversed first plane at 24.
			InterleaveTransform(inputBytes, 12, outputBytes, 12, 3, 2, 6, 270, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// 90 with no padding: the first output pair is row 1, column 0 of each plane, 04 and
			// 2C.
			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			outputBytesTest = new byte[]{ 0x04, 0x2C, 0x01, 0x0B, 0x05, 0x37, 0x02, 0x16, 0x06, 0x42, 0x03, 0x21 };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, outputBytes, 3, 2, 3, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Stride 4 with width 3 adds one padding byte per row, and the output equals the
			// unpadded 90 case.
			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x04, 0x05, 0x06, 0x00, 0x0B, 0x16, 0x21, 0x00, 0x2C, 0x37, 0x42, 0x00 };
			outputBytesTest = new byte[]{ 0x04, 0x2C, 0x01, 0x0B, 0x05, 0x37, 0x02, 0x16, 0x06, 0x42, 0x03, 0x21 };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, outputBytes, 3, 2, 4, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x00, 0x04, 0x05, 0x06, 0x00, 0x0B, 0x16, 0x21, 0x00, 0x2C, 0x37, 0x42, 0x00 };
			outputBytesTest = new byte[]{ 0x2C, 0x04, 0x0B, 0x01, 0x37, 0x05, 0x16, 0x02, 0x42, 0x06, 0x21, 0x03 };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, 0, outputBytes, 0, 3, 2, 4, 90, true);

			// Stride 0 makes planarOffset width*height, 6, so the two planes are reversed in step.
			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			outputBytesTest = new byte[]{ 0x06, 0x42, 0x05, 0x37, 0x04, 0x2C, 0x03, 0x21, 0x02, 0x16, 0x01, 0x0B };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, outputBytes, 3, 2, 0, 180);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x0B, 0x16, 0x21, 0x2C, 0x37, 0x42 };
			// Reversed planes swap the two bytes of every 180 pair.
			outputBytesTest = new byte[]{ 0x42, 0x06, 0x37, 0x05, 0x2C, 0x04, 0x21, 0x03, 0x16, 0x02, 0x0B, 0x01 };
			outputBytes = new byte[outputBytesTest.Length];
			InterleaveTransform(inputBytes, 0, outputBytes, 0, 3, 2, 0, 180, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);
		}

		/// <summary>
		/// Deinterleaving 00..09 sends even offsets to the first five bytes and odd offsets to the
		/// last five.
		/// </summary>
		static void DeinterleaveTest() {
			byte[] inputBytes = new byte[]{ 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09 };
			byte[] outputBytesTest = new byte[]{ 0x00, 0x02, 0x04, 0x06, 0x08, 0x01, 0x03, 0x05, 0x07, 0x09 };
			byte[] outputBytes = new byte[inputBytes.Length];
			Deinterleave(inputBytes, outputBytes);
			CheckSequenceEqual(outputBytesTest, outputBytes);
		}

		/// <summary>
		/// Same input as the plain split with reversePlanes true, so the two halves change places.
		/// </summary>
		static void DeinterleaveReverseTest() {
			byte[] inputBytes = new byte[]{ 0x00, 0x01, 0x02, 0x03, 0x04, 0x05, 0x06, 0x07, 0x08, 0x09 };
			byte[] outputBytesTest = new byte[]{ 0x01, 0x03, 0x05, 0x07, 0x09, 0x00, 0x02, 0x04, 0x06, 0x08 };
			byte[] outputBytes = new byte[inputBytes.Length];
			Deinterleave(inputBytes, 0, outputBytes, 0, inputBytes.Length, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);
		}

		/// <summary>
		/// The pairs repeat each value, so both output planes hold the same rotated sequence.
		/// </summary>
		static void DeinterleaveTransformTest() {
			// Three samples per row, two rows and stride 3, so there is no padding.
			byte[] inputBytes = new byte[]{ 0x01, 0x01, 0x02, 0x02, 0x03, 0x03, 0x04, 0x04, 0x05, 0x05, 0x06, 0x06 };
			byte[] outputBytesTest = new byte[]{ 0x03, 0x06, 0x02, 0x05, 0x01, 0x04, 0x03, 0x06, 0x02, 0x05, 0x01, 0x04 };
			byte[] outputBytes = new byte[outputBytesTest.Length];
			DeinterleaveTransform(inputBytes, outputBytes, 3, 2, 3, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// inputStart 5 and outputStart 4 shift both regions. The offset table is built from
			// inputStart, and the first four output bytes stay zero.
			inputBytes = new byte[]{ 0x00, 0x00, 0x00, 0x00, 0x00, 0x01, 0x01, 0x02, 0x02, 0x03, 0x03, 0x04, 0x04, 0x05, 0x05, 0x06, 0x06 };
			outputBytesTest = new byte[]{ 0x00, 0x00, 0x00, 0x00, 0x03, 0x06, 0x02, 0x05, 0x01, 0x04, 0x03, 0x06, 0x02, 0x05, 0x01, 0x04 };
			outputBytes = new byte[outputBytesTest.Length];
			DeinterleaveTransform(inputBytes, 5, outputBytes, 4, 3, 2, 3, 270, false);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// A square 3x3 input, as the 90 path expects.
			inputBytes = new byte[]{ 0x01, 0x01, 0x02, 0x02, 0x03, 0x03, 0x04, 0x04, 0x05, 0x05, 0x06, 0x06, 0x07, 0x07, 0x08, 0x08, 0x09, 0x09 };
			outputBytesTest = new byte[]{ 0x07, 0x04, 0x01, 0x08, 0x05, 0x02, 0x09, 0x06, 0x03, 0x07, 0x04, 0x01, 0x08, 0x05, 0x02, 0x09, 0x06, 0x03 };
			outputBytes = new byte[outputBytesTest.Length];
			DeinterleaveTransform(inputBytes, outputBytes, 3, 3, 3, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// The first pair is 01,02 rather than 01,01, which shows which plane each byte lands
			// in: the 02 ends the first half and the 01 ends the second.
			inputBytes = new byte[]{ 0x01, 0x02, 0x02, 0x02, 0x03, 0x03, 0x04, 0x04, 0x05, 0x05, 0x06, 0x06, 0x07, 0x07, 0x08, 0x08, 0x09, 0x09 };
			outputBytesTest = new byte[]{ 0x09, 0x08, 0x07, 0x06, 0x05, 0x04, 0x03, 0x02, 0x02, 0x09, 0x08, 0x07, 0x06, 0x05, 0x04, 0x03, 0x02, 0x01 };
			outputBytes = new byte[outputBytesTest.Length];
			DeinterleaveTransform(inputBytes, 0, outputBytes, 0, 3, 3, 3, 180, true);
			CheckSequenceEqual(outputBytesTest, outputBytes);
		}

		/// <summary>
		/// Each case exercises one rotation of Transform; chunkLength is 1 unless passed.
		/// </summary>
		static void TransformTest() {
			byte[] inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06 };
			byte[] outputBytesTest = new byte[]{ 0x03, 0x06, 0x02, 0x05, 0x01, 0x04 };
			byte[] outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 3, 2, 3, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06 };
			outputBytesTest = new byte[]{ 0x04, 0x01, 0x05, 0x02, 0x06, 0x03 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 3, 2, 3, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06 };
			outputBytesTest = new byte[]{ 0x06, 0x05, 0x04, 0x03, 0x02, 0x01 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 3, 2, 3, 180);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x02, 0x03, 0x04, 0x05, 0x06 };
			// Width 2 and height 3 show a non-square single plane rotated by 270: the columns come
			// out as 2,4,6 and 1,3,5.
			outputBytesTest = new byte[]{ 0x02, 0x04, 0x06, 0x01, 0x03, 0x05 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 2, 3, 2, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Empty arrays with width 8 and height 5 need 40 output bytes, so these cases take the
			// early return and compare two empty arrays.
			inputBytes = new byte[]{};
			outputBytesTest = new byte[]{};
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 8, 5, 10, 270);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{};
			outputBytesTest = new byte[]{};
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 8, 5, 10, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{};
			outputBytesTest = new byte[]{};
			outputBytes = new byte[outputBytesTest.Length];
			// Same early return, here with outputStart 5.
			Transform(inputBytes, 0, outputBytes, 5, 8, 5, 10, 90);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Nine two-byte chunks with stride 0; chunkLength 2 keeps each pair together while the
			// 3x3 grid turns.
			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63 };
			outputBytesTest = new byte[]{ 0x03, 0x21, 0x06, 0x42, 0x09, 0x63, 0x02, 0x16, 0x05, 0x37, 0x08, 0x58, 0x01, 0x0B, 0x04, 0x2C, 0x07, 0x4D };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, 0, outputBytes, 0, 3, 3, 0, 270, 2);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Same grid with stride 4, so two padding bytes per row; the output must equal the
			// unpadded result.
			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x00, 0x00, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x00, 0x00, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x03, 0x21, 0x06, 0x42, 0x09, 0x63, 0x02, 0x16, 0x05, 0x37, 0x08, 0x58, 0x01, 0x0B, 0x04, 0x2C, 0x07, 0x4D };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, 0, outputBytes, 0, 3, 3, 4, 270, 2);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x00, 0x00, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x00, 0x00, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x07, 0x4D, 0x04, 0x2C, 0x01, 0x0B, 0x08, 0x58, 0x05, 0x37, 0x02, 0x16, 0x09, 0x63, 0x06, 0x42, 0x03, 0x21 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, 0, outputBytes, 0, 3, 3, 4, 90, 2);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// 180 with padding exercises the jump over each row's padding.
			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x00, 0x00, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x00, 0x00, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x09, 0x63, 0x08, 0x58, 0x07, 0x4D, 0x06, 0x42, 0x05, 0x37, 0x04, 0x2C, 0x03, 0x21, 0x02, 0x16, 0x01, 0x0B };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, 0, outputBytes, 0, 3, 3, 4, 180, 2);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Rotation 0 with padding takes the row-by-row copy into a packed output starting at
			// 6.
			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x00, 0x00, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x00, 0x00, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63, 0x00, 0x00 };
			outputBytesTest = new byte[]{ 0x00, 0x00, 0x00, 0x00, 0x00, 0x00, 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, 0, outputBytes, 6, 3, 3, 4, 0, 2);
			CheckSequenceEqual(outputBytesTest, outputBytes);

			// Rotation 0 with stride equal to width takes the single block copy.
			inputBytes = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63 };
			outputBytesTest = new byte[]{ 0x01, 0x0B, 0x02, 0x16, 0x03, 0x21, 0x04, 0x2C, 0x05, 0x37, 0x06, 0x42, 0x07, 0x4D, 0x08, 0x58, 0x09, 0x63 };
			outputBytes = new byte[outputBytesTest.Length];
			Transform(inputBytes, outputBytes, 6, 3, 6, 0);
			CheckSequenceEqual(outputBytesTest, outputBytes);
		}

		/// <summary>
		/// A length mismatch throws before the loop, so the loop never indexes past the shorter
		/// array.
		/// </summary>
		static void CheckSequenceEqual(byte[] test, byte[] actual) {
			if (test.Length != actual.Length) {
				Check(false);
			}
			for (int i=0; i<test.Length; i++) {
				if (test[i] != actual[i]) {
					Check(false);
				}
			}
		}

		/// <summary>
		/// Uses a fixed message, so a failure does not say which check failed.
		/// </summary>
		static void Check(bool condition) {
			Check(condition, "Condition failed.");
		}

		/// <summary>
		/// Throws a plain Exception carrying message when condition is false, and returns
		/// otherwise.
		/// </summary>
		static void Check(bool condition, string message) {
			if (!condition) {
				throw new Exception(message);
			}
		}
	}
}
