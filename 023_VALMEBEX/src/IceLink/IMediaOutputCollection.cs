namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of media outputs.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TMediaOutputCollection> : Collection<TIOutput, TMediaOutputCollection>
        where TIOutput : IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TIInput : IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
        where TMediaOutputCollection : IMediaOutputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TMediaOutputCollection>
    {
        /// <summary>
        /// The owner.
        /// </summary>
        public TIInput Input
        {
            get;
            set;
        }

        /// <summary>
        /// Creates a new collection with the specified owner.
        /// </summary>
        /// <param name="input">The owner.</param>
        public IMediaOutputCollection(TIInput input)
        {
            this.Input = input;
        }

        /// <summary>
        /// Releases all resources used by this instance.
        /// </summary>
        public void Destroy()
        {
            // Items are removed before the owner is cleared so each removal can still unlink from
            // the input.
            RemoveAll();
            Input = default(TIInput);
        }

        /// <summary>
        /// Adds the specified item to the collection.
        /// </summary>
        /// <param name='value'>
        /// The item.
        /// </param>
		protected override void AddSuccessNoLock(TIOutput value)
		{
			// The item is added locally first, then linked back to the owner, so both sides list
			// each other.
			base.AddSuccess(value);
			value.AddOutput(Input);
		}

        /// <summary>
        /// Removes the specified item from the collection.
        /// </summary>
        /// <param name='value'>
        /// The item.
        /// </param>
		protected override void RemoveSuccessNoLock(TIOutput value)
		{
			// The item is removed locally first, then unlinked from the owner, mirroring the add
			// order.
			base.RemoveSuccess(value);
			value.RemoveOutput(Input);
		}
    }
}
