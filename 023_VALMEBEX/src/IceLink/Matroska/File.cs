namespace VALMEBEX.IceLink.Matroska
{
	/// <summary>
	/// A Matroska file element
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class File
	{
		/// <summary>
		/// Gets or sets the EBML element
		/// </summary>
		public Ebml Ebml
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets the segment element
		/// </summary>
		public Segment Segment
		{
			get;
			set;
		}

		/// <summary>
		/// Constructs a Matroska file element
		/// </summary>
		public File()
		{
		}

		/// <summary>
		/// Constructs a Matroska file element from a set of bytes
		/// </summary>
		/// <param name="bytes">The set of bytes</param>
		public File(byte[] bytes)
            : this()
		{
            // Top-level elements may come in any order; if an ID appears again, the later element
            // replaces the earlier one.
            int index = 0;
            while (index < bytes.Length)
            {
                var id = Element.ReadId(bytes, index, out index);
                var value = Element.ReadValue(bytes, index, out index);
                if (Element.Compare(id, VALMEBEX.IceLink.Matroska.Ebml.EbmlId))
                    this.Ebml = new VALMEBEX.IceLink.Matroska.Ebml(value);
                else if (Element.Compare(id, VALMEBEX.IceLink.Matroska.Segment.EbmlId))
                    this.Segment = new Segment(value);
                else
					Log.Warn("Unrecognized ID in MatroskaFile: " + BitAssistant.GetHexString(id));
            }
		}

		/// <summary>
		/// Gets the serialized bytes of this element
		/// </summary>
		/// <returns></returns>
		public byte[] GetBytes()
		{
            var stream = new ByteOutputStream();
            // Missing parts are left out rather than written as empty elements.
            if (Ebml != null)
                stream.WriteBuffer(Ebml.GetBytes());
            if (Segment != null)
                stream.WriteBuffer(Segment.GetBytes());
            return stream.ToArray();
		}

		/// <summary>
		/// Merges two file elements together
		/// </summary>
		/// <param name="file">The file to merge into the current</param>
		public void Merge(File file)
		{
			if (file != null)
			{
				// Where this file has no part, the other file's instance is taken by reference;
				// otherwise the two are merged in place.
				if (Ebml == null)
					Ebml = file.Ebml;
				else
					Ebml.Merge(file.Ebml);
                if (Segment == null)
                    Segment = file.Segment;
                else
				    Segment.Merge(file.Segment);
			}
		}
	}
}
