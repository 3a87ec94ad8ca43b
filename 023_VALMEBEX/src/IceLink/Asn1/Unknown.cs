namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// A class representing an unkown asn1 class. 
	/// </summary>
	internal class Unknown : Any
	{
		#region Properties

		/// <summary>
		/// Gets or sets the tag.
		/// </summary>
		public int Tag
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the class.
		/// </summary>
		public int Klass
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets a value indicating whether is constructed.
		/// </summary>
		public bool IsConstructed
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets a value indicating whether is indefinite.
		/// </summary>
		public bool IsIndefinite
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the value.
		/// </summary>
		public byte[] Value
		{
			get;
			set;
		}

		#endregion

		#region Constructors

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="tag">Output tag type (pass in an element of the VALMEBEX.Asn1.UniversalTag class).</param>
		/// <param name="klass">Output tag class (VALMEBEX.Asn1.UniversalClass).</param>
		/// <param name="isConstructed">True if tag must be constructed.</param>
		/// <param name="isIndefinite">True if length should be indefinite.</param>
		public Unknown(int tag, int klass, bool isConstructed, bool isIndefinite)
			: this(tag, klass, isConstructed, isIndefinite, null)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="tag">Output tag type (pass in an element of the VALMEBEX.Asn1.UniversalTag class).</param>
		/// <param name="klass">Output tag class (VALMEBEX.Asn1.UniversalClass).</param>
		/// <param name="isConstructed">True if tag must be constructed.</param>
		/// <param name="isIndefinite">True if length should be indefinite.</param>
		/// <param name="value">The underlying contents.</param>
		public Unknown(int tag, int klass, bool isConstructed, bool isIndefinite, byte[] value) : base()
		{
			this.Tag = tag;
			this.Klass = klass;
			this.IsConstructed = isConstructed;
			this.IsIndefinite = isIndefinite;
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
			tag = this.Tag;
			klass = this.Klass;
			isConstructed = this.IsConstructed;
			isIndefinite = this.IsIndefinite;
		}

		/// <summary>
		/// Gets the contents of the tag.
		/// </summary>
		/// <returns>Tag contents (null if the tag is constructed).</returns>
		public override byte[] GetContents()
		{
			// Returned as stored; null when built by the four-argument constructor.
			return this.Value;
		}

		/// <summary>
		/// Parses the contents of a tag.
		/// </summary>
		/// <param name="tag">Output tag type (pass in an element of the VALMEBEX.Asn1.UniversalTag class).</param>
		/// <param name="klass">Output tag class (VALMEBEX.Asn1.UniversalClass).</param>
		/// <param name="isConstructed">True if tag must be constructed.</param>
		/// <param name="isIndefinite">True if length should be indefinite.</param>
		/// <param name="contents">The contents to parse.</param>
		/// <returns>The any tag.</returns>
		public static Unknown ParseContents(int tag, int klass, bool isConstructed, bool isIndefinite, byte[] contents)
		{
			// The contents array is kept by reference, not copied.
			return new Unknown(tag, klass, isConstructed, isIndefinite, contents);
		}

		/// <summary>
		/// Unwraps an "unknown" ASN.1 type.
		/// </summary>
		/// <param name="any">The ASN.1 structure to unwrap.</param>
		/// <param name="tag">The tag decoded as a result of the unwrapping.</param>
		/// <returns>The unwrapped ASN.1 structure, or null if it was not of an "unknown" type.</returns>
		public static Any Unwrap(Any any, out int tag)
		{
			Unknown unknownNode = any as Unknown;
			if (unknownNode == null)
			{
				// A tag of -1 with a null result tells the caller the node was of some other type.
				tag = -1;
				return null;
			}
			tag = unknownNode.Tag;
			// The stored contents are parsed as one complete encoding with its own tag and length,
			// as when an explicit tag wraps an inner value.
			return Any.ParseBytes(unknownNode.Value);
		}

		#endregion
	}
}
