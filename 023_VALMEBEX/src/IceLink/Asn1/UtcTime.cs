using System;

namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// Class representing the ASN.1 Utc time class.
	/// </summary>
	internal class UtcTime : Any
	{
		#region Properties

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		public DateTime Value
		{
			get;
			set;
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Constructor.
		/// </summary>
		public UtcTime() : this(DateTime.MinValue)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="value">Underlying value.</param>
		public UtcTime(DateTime value) : base()
		{
			this.Value = value;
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
			tag = UniversalTag.UtcTimeType;
			klass = (int) UniversalClass.Universal;
			isConstructed = false;
			isIndefinite = false;
		}

		/// <summary>
		/// Gets the contents of the tag.
		/// </summary>
		/// <returns>Tag contents (null if the tag is constructed).</returns>
		public override byte[] GetContents()
		{
			// Six fields of two digits each plus a trailing Z, so the value is written as
			// YYMMDDhhmmssZ; the year keeps only two digits.
			return Utf8.Encode(Any.SerializeTimestamp(this.Value, 2, 2, 2, 2, 2, 2) + "Z");
		}

		/// <summary>
		/// Parses the contents of a tag.
		/// </summary>
		/// <param name="contents">The contents to parse.</param>
		/// <returns>The any tag.</returns>
		public static UtcTime ParseContents(byte[] contents)
		{
			// The text is parsed back with the shared timestamp reader; a null contents array
			// throws on reading its Length.
			return new UtcTime(Any.DeserializeTimestamp(Utf8.Decode(contents, 0, contents.Length)));
		}

		#endregion
	}
}
