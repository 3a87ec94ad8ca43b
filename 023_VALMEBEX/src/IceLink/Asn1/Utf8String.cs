namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// Class representing the ASN.1 UTF8 string class.
	/// </summary>
	internal class Utf8String : Any
	{
		#region Properties

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		public string Value
		{
			get;
			set;
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Constructor.
		/// </summary>
		public Utf8String() : this(default(string))
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="value">Underlying value.</param>
		public Utf8String(string value) : base()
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
			tag = UniversalTag.Utf8StringType;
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
			// A null Value is passed straight to the encoder.
			return Utf8.Encode(this.Value);
		}

		/// <summary>
		/// Parses the contents of a tag.
		/// </summary>
		/// <param name="contents">The contents to parse.</param>
		/// <returns>The any tag.</returns>
		public static Utf8String ParseContents(byte[] contents)
		{
			// A null contents array throws on reading its Length.
			return new Utf8String(Utf8.Decode(contents, 0, contents.Length));
		}

		#endregion
	}
}
