namespace VALMEBEX.IceLink.Asn1
{
	/// <summary>
	/// Container class to wrap an asn1 Any object and it's associated options when set order doesn't matter.
	/// </summary>
	internal class SetElement
	{
		/// <summary>
		/// Gets or sets optional.
		/// </summary>
		public bool Optional
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets default.
		/// </summary>
		public byte[] Default
		{
			get;
			set;
		}

		/// <summary>
		/// Gets or sets value.
		/// </summary>
		public Any Value
		{
			get;
			set;
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="value"></param>
		public SetElement(Any value) : this(value, null, false)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="value"></param>
		/// <param name="defaultt"></param>
		public SetElement(Any value, byte[] defaultt) : this(value, defaultt, false)
		{
		}

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="value"></param>
		/// <param name="defaultt"></param>
		/// <param name="optional"></param>
		public SetElement(Any value, byte[] defaultt, bool optional)
		{
			// Only stores the three values; nothing here reads Optional or Default, so their
			// meaning rests with whoever walks the set.
			this.Value = value;
			this.Optional = optional;
			this.Default = defaultt;
		}
	}
}
