namespace VALMEBEX.IceLink.Matroska
{
	/// <summary>
	/// An Extensible Binary Markup Language (EBML) element
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class Ebml : Element
	{
		/// <summary>
		/// The ID to use for EBML elements
		/// </summary>
		public static byte[] EbmlId
		{
			// A new array is returned on each get, so a caller that modifies the result cannot
			// change the ID used by other elements.
			get { return new byte[] { 0x1A, 0x45, 0xDF, 0xA3 }; }
		}

		/// <summary>
		/// The ID of this element
		/// </summary>
		public override byte[] Id
		{
			get { return Ebml.EbmlId; }
		}

		/// <summary>
		/// The EBML version
		/// </summary>
		public long EbmlVersion
		{
			get;
			set;
		}

		/// <summary>
		/// The EBML read version
		/// </summary>
		public long EbmlReadVersion
		{
			get;
			set;
		}

		/// <summary>
		/// The maximum ID length allowed in the EBML
		/// </summary>
		public long EbmlMaxIdLength
		{
			get;
			set;
		}

		/// <summary>
		/// The maximum size length allowed in this EBML
		/// </summary>
		public long EbmlMaxSizeLength
		{
			get;
			set;
		}

		/// <summary>
		/// The doc type of this EBML (ex: "matroska")
		/// </summary>
		public string DocType
		{
			get;
			set;
		}

		/// <summary>
		/// The doc version of this EBML
		/// </summary>
		public long DocTypeVersion
		{
			get;
			set;
		}

		/// <summary>
		/// The doc read version of this EBML
		/// </summary>
		public long DocTypeReadVersion
		{
			get;
			set;
		}

		/// <summary>
		/// The default EBML version
		/// </summary>
		public static long DefaultEbmlVersion
		{
			get { return 1; }
		}

		/// <summary>
		/// The deafult EBML read version
		/// </summary>
		public static long DefaultEbmlReadVersion
		{
			get { return 1; }
		}

		/// <summary>
		/// The default EBML maximum ID length
		/// </summary>
		public static long DefaultEbmlMaxIdLength
		{
			get { return 4; }
		}

		/// <summary>
		/// The default EBML maximum size length
		/// </summary>
		public static long DefaultEbmlMaxSizeLength
		{
			get { return 8; }
		}

		/// <summary>
		/// The default doc type
		/// </summary>
		public static string DefaultDocType
		{
			get { return "matroska"; }
		}

		/// <summary>
		/// The default doc type version
		/// </summary>
		public static long DefaultDocTypeVersion
		{
			get { return 1; }
		}

		/// <summary>
		/// The default doc type read version
		/// </summary>
		public static long DefaultDocTypeReadVersion
		{
			get { return 1; }
		}

		/// <summary>
		/// Constructs an EBML element
		/// </summary>
		public Ebml()
			: base()
		{
			EbmlVersion = DefaultEbmlVersion;
			EbmlReadVersion = DefaultEbmlReadVersion;
			EbmlMaxIdLength = DefaultEbmlMaxIdLength;
			EbmlMaxSizeLength = DefaultEbmlMaxSizeLength;
			DocType = DefaultDocType;
			DocTypeVersion = DefaultDocTypeVersion;
			DocTypeReadVersion = DefaultDocTypeReadVersion;
		}

		private static byte[] EbmlVersionId = new byte[] { 0x42, 0x86 };
		private static byte[] EbmlReadVersionId = new byte[] { 0x42, 0xF7 };
		private static byte[] EbmlMaxIdLengthId = new byte[] { 0x42, 0xF2 };
		private static byte[] EbmlMaxSizeLengthId = new byte[] { 0x42, 0xF3 };
		private static byte[] DocTypeId = new byte[] { 0x42, 0x82 };
		private static byte[] DocTypeVersionId = new byte[] { 0x42, 0x87 };
		private static byte[] DocTypeReadVersionId = new byte[] { 0x42, 0x85 };

		/// <summary>
		/// Constructs an EBML element from a set of bytes
		/// </summary>
		/// <param name="bytes">The set of bytes</param>
		public Ebml(byte[] bytes)
			: this()
		{
			// Any property not present in the bytes keeps the default set by the chained
			// parameterless constructor.
			int index = 0;
			while (index < bytes.Length)
			{
				var id = ReadId(bytes, index, out index);
				var value = ReadValue(bytes, index, out index);
				// Each child is read as an ID followed by a size-prefixed value, so the index
				// advances past both before the next test; an unknown ID is logged and skipped,
				// not treated as an error.
				if (Compare(id, Ebml.EbmlVersionId))
					EbmlVersion = ReadUnsignedInteger(value);
				else if (Compare(id, Ebml.EbmlReadVersionId))
					EbmlReadVersion = ReadUnsignedInteger(value);
				else if (Compare(id, Ebml.EbmlMaxIdLengthId))
					EbmlMaxIdLength = ReadUnsignedInteger(value);
				else if (Compare(id, Ebml.EbmlMaxSizeLengthId))
					EbmlMaxSizeLength = ReadUnsignedInteger(value);
				else if (Compare(id, Ebml.DocTypeId))
					DocType = ReadString(value);
				else if (Compare(id, Ebml.DocTypeVersionId))
					DocTypeVersion = ReadUnsignedInteger(value);
				else if (Compare(id, Ebml.DocTypeReadVersionId))
					DocTypeReadVersion = ReadUnsignedInteger(value);
				else
					Log.Warn("Unrecognized ID in MatroskaEbml: " + BitAssistant.GetHexString(id));
			}
		}

		/// <summary>
		/// Gets the serialized bytes of this element
		/// </summary>
		/// <returns></returns>
		override protected byte[] GetInnerBytes()
		{
			var stream = new ByteOutputStream();
			// A field is written only when it differs from its default, unless WriteDefaultValues
			// forces every field out; a reader that fills in the defaults then rebuilds the same
			// values.
			if (WriteDefaultValues || EbmlVersion != Ebml.DefaultEbmlVersion)
				WriteUnsignedInteger(EbmlVersion, Ebml.EbmlVersionId, stream);
			if (WriteDefaultValues || EbmlReadVersion != Ebml.DefaultEbmlReadVersion)
				WriteUnsignedInteger(EbmlReadVersion, Ebml.EbmlReadVersionId, stream);
			if (WriteDefaultValues || EbmlMaxIdLength != Ebml.DefaultEbmlMaxIdLength)
				WriteUnsignedInteger(EbmlMaxIdLength, Ebml.EbmlMaxIdLengthId, stream);
			if (WriteDefaultValues || EbmlMaxSizeLength != Ebml.DefaultEbmlMaxSizeLength)
				WriteUnsignedInteger(EbmlMaxSizeLength, Ebml.EbmlMaxSizeLengthId, stream);
			// A null DocType is never written, even when WriteDefaultValues is set, because UTF-8
			// encoding needs a string.
			if (WriteDefaultValues || DocType != Ebml.DefaultDocType)
			{
				if (DocType != null)
					WriteString(DocType, Ebml.DocTypeId, stream);
			}
			if (WriteDefaultValues || DocTypeVersion != Ebml.DefaultDocTypeVersion)
				WriteUnsignedInteger(DocTypeVersion, Ebml.DocTypeVersionId, stream);
			if (WriteDefaultValues || DocTypeReadVersion != Ebml.DefaultDocTypeReadVersion)
				WriteUnsignedInteger(DocTypeReadVersion, Ebml.DocTypeReadVersionId, stream);
			return stream.ToArray();
		}

		/// <summary>
		/// Merges two EBML elements together
		/// </summary>
		/// <param name="ebml">The EBML to merge into the current</param>
		public void Merge(Ebml ebml)
		{
		}
	}
}
