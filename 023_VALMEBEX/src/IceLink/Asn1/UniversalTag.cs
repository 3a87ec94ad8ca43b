using System;

namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// A class containing values for tags in the Universal class.
	/// </summary>
	internal class UniversalTag
	{
		// BER/DER universal tags

		/// <summary>
		/// Boolean type.
		/// </summary>
		public const int BooleanType = 1;

		/// <summary>
		/// Integer type.
		/// </summary>
		public const int IntegerType = 2;

		/// <summary>
		/// Bit string type.
		/// </summary>
		public const int BitStringType = 3;

		/// <summary>
		/// Octet string type.
		/// </summary>
		public const int OctetStringType = 4;

		/// <summary>
		/// Null type.
		/// </summary>
		public const int NullType = 5;

		/// <summary>
		/// Object identifier type.
		/// </summary>
		public const int ObjectIdentifierType = 6;

		/// <summary>
		/// Object descriptor type.
		/// </summary>
		public const int ObjectDescriptorType = 7;
		
		/// <summary>
		/// External type.
		/// </summary>
		public const int ExternalType = 8;

		/// <summary>
		/// Real type.
		/// </summary>
		public const int RealType = 9;

		/// <summary>
		/// Enumerated type.
		/// </summary>
		public const int EnumeratedType = 10;

		/// <summary>
		/// Embedded pdv type.
		/// </summary>
		public const int EmbeddedPdvType = 11;

		/// <summary>
		/// Utf8 string type.
		/// </summary>
		public const int Utf8StringType = 12;

		/// <summary>
		/// Relative oid type.
		/// </summary>
		public const int RelativeOidType = 13;

		/// <summary>
		/// Sequence type.
		/// </summary>
		public const int SequenceType = 16;

		/// <summary>
		/// Set type.
		/// </summary>
		public const int SetType = 17;

		/// <summary>
		/// Numeric string type.
		/// </summary>
		public const int NumericStringType = 18;

		/// <summary>
		/// Printable string type.
		/// </summary>
		public const int PrintableStringType = 19;

		/// <summary>
		/// Teletex string type.
		/// </summary>
		public const int TeletexStringType = 20;

		/// <summary>
		/// Videotex string type.
		/// </summary>
		public const int VideotexStringType = 21;

		/// <summary>
		/// Ia5 string type.
		/// </summary>
		public const int Ia5StringType = 22;

		/// <summary>
		/// Utc time type.
		/// </summary>
		public const int UtcTimeType = 23;

		/// <summary>
		/// Generalized time type.
		/// </summary>
		public const int GeneralizedTimeType = 24;

		/// <summary>
		/// Graphic string type.
		/// </summary>
		public const int GraphicStringType = 25;

		/// <summary>
		/// Visible string type.
		/// </summary>
		public const int VisibleStringType = 26;

		/// <summary>
		/// General string type.
		/// </summary>
		public const int GeneralStringType = 27;

		/// <summary>
		/// Universal string type.
		/// </summary>
		public const int UniversalStringType = 28;              // See RFC 2459, 4.1.2.4

		/// <summary>
		/// Character string type.
		/// </summary>
		public const int CharacterStringType = 29;              // See RFC 2459, 4.1.2.4

		/// <summary>
		/// Bmp string type.
		/// </summary>
		public const int BmpStringType = 30;
	}
}
