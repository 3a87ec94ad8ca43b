namespace VALMEBEX.IceLink
{
	public abstract partial class MediaStream<TIOutput, TIOutputCollection, TIInput, TIInputCollection, TIElement, TSource, TSink, TPipe, TTrack, TBranch, TFrame, TBuffer, TBufferCollection, TFormat, TFormatCollection>
	{
		private bool _Deactivated;

		/// <summary>
		/// Gets or sets whether the stream is deactivated by the application. Setting a new value
		/// raises <see cref="OnDisabledChange"/>.
		/// </summary>
		public bool Deactivated
		{
			get { return _Deactivated; }
			set
			{
				if (_Deactivated != value)
				{
					_Deactivated = value;
					RaiseDisabledChange();
				}
			}
		}

		/// <summary>
		/// Raised when the disabled state of the stream may have changed.
		/// </summary>
		public event Action0 OnDisabledChange;

		/// <summary>
		/// Raises the disabled change event.
		/// </summary>
		protected void RaiseDisabledChange()
		{
			var onDisabledChange = OnDisabledChange;
			if (onDisabledChange != null)
			{
				onDisabledChange();
			}
		}
	}
}
