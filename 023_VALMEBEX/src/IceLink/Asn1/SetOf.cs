using System;
using System.Collections.Generic;

namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// A class representing a set of the same type.
	/// </summary>
	/// <typeparam name="T">Type of each node in set.</typeparam>
	internal class SetOf<T> : ArrayOf<T> where T : Any
	{
		#region Constructors

		/// <summary>
		/// Constructor.
		/// </summary>
		public SetOf() : base()
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="values"></param>
		public SetOf(T[] values) : base()
		{
			this.Values = values;
		}

		#endregion

		#region Any

		/// <summary>
		/// Gets the tag's properties.
		/// </summary>
		/// <param name="tag">Output tag type (pass in an element of the VALMEBEX.Asn1.UniversalTag class).</param>
		/// <param name="klass">Output tag class (VALMEBEX.Asn1.UniversalClass).</param>
		/// <param name="isConstructed">True if tag must be constructed.</param>
		/// <param name="isIndefinite">True if length should be indefinite.</param>
		public override void GetProperties(out int tag, out int klass, out bool isConstructed, out bool isIndefinite)
		{
			tag = UniversalTag.SetType;
			klass = (int)UniversalClass.Universal;
			isConstructed = true;
			isIndefinite = false;
		}

		/// <summary>
		/// Gets the contents of the tag.
		/// </summary>
		/// <returns>Tag contents (null if the tag is constructed).</returns>
		public override byte[] GetContents()
		{
			// Each element is encoded whole, tag and length included, because the sort compares
			// complete encodings, not bare contents.
			List<byte[]> asnByteArrays = new List<byte[]>();
			foreach (T asnByteArray in Values)
			{
				asnByteArrays.Add(asnByteArray.GetBytes());
			}
			// DER requires SET OF elements in ascending order of their encodings, so the same
			// values always yield identical bytes whatever order Values holds.
			Sort.QuickSort(asnByteArrays, CompareByteArrays);
			ByteCollection byteCollection = new ByteCollection();
			foreach (byte[] asnByteArray in asnByteArrays)
			{
				byteCollection.AddRange(asnByteArray);
			}
			return byteCollection.ToArray();
		}

		#endregion

		#region Byte Comparison

		/// <summary>
		/// Orders encodings as unsigned bytes, left to right; a null array sorts before any other,
		/// including another null.
		/// </summary>
		private CompareResult CompareByteArrays(byte[] byteArray1, byte[] byteArray2)
		{
			if (byteArray1 == null)
			{
				return CompareResult.Negative;
			}

			if (byteArray2 == null)
			{
				return CompareResult.Positive;
			}

			for (int i = 0; i < MathAssistant.Min(byteArray1.Length, byteArray2.Length); i++)
			{
				byte byte1 = byteArray1[i];
				byte byte2 = byteArray2[i];
				if (byte1 < byte2)
				{
					return CompareResult.Negative;
				}
				else if (byte1 > byte2)
				{
					return CompareResult.Positive;
				}
			}

			// When one encoding is a prefix of the other, the shorter sorts first, so {0x01} comes
			// before {0x01, 0x00}.
			if (byteArray1.Length < byteArray2.Length)
			{
				return CompareResult.Negative;
			}
			if (byteArray1.Length > byteArray2.Length)
			{
				return CompareResult.Positive;
			}
			return CompareResult.Equal;
		}

		#endregion
	}
}
