namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Presents a collection of media inputs.
    /// </summary>
    [System.Runtime.InteropServices.ComVisible(true)]
    public abstract class IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TMediaInputCollection> : Collection<TIInput, TMediaInputCollection>
        where TIOutput : IMediaOutput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TIInput : IMediaInput<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
        where TMediaInputCollection : IMediaInputCollection<TIOutput, TIInput, TFrame, TBuffer, TBufferCollection, TFormat, TMediaInputCollection>
    {
        /// <summary>
        /// The owner.
        /// </summary>
        public TIOutput Output
        {
            get;
            set;
        }

        /// <summary>
        /// Creates a new collection with the specified owner.
        /// </summary>
        /// <param name="output">The owner.</param>
        public IMediaInputCollection(TIOutput output)
        {
            this.Output = output;
        }

        /// <summary>
        /// Releases all resources used by this instance.
        /// </summary>
        public void Destroy()
        {
            // Items are removed before the owner is cleared so each removal can still unlink from
            // the output.
            RemoveAll();
            Output = default(TIOutput);
        }

        /// <summary>
        /// Adds the specified item to the collection.
        /// </summary>
        /// <param name='value'>
        /// The item.
        /// </param>
        protected override void AddSuccessNoLock(TIInput value)
        {
            // The item is added locally first, then linked back to the owner, so both sides list
            // each other.
            base.AddSuccess(value);
            value.AddInput(Output);
        }

        /// <summary>
        /// Removes the specified item from the collection.
        /// </summary>
        /// <param name='value'>
        /// The item.
        /// </param>
        protected override void RemoveSuccessNoLock(TIInput value)
        {
            // The item is removed locally first, then unlinked from the owner, mirroring the add
            // order.
            base.RemoveSuccess(value);
            value.RemoveInput(Output);
        }
    }
}
