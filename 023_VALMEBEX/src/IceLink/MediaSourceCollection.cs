using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    /// <summary>
    /// Provides a media source collection.
    /// </summary>
    /// <typeparam name="TISource">Type Source</typeparam>
    /// <typeparam name="TISink">Type Sink</typeparam>
    /// <typeparam name="TFrame">Type Frame</typeparam>
    /// <typeparam name="TBuffer">Type Buffer</typeparam>
    /// <typeparam name="TBufferCollection">Type Buffer Collection</typeparam>
    /// <typeparam name="TFormat">Type Format</typeparam>
    /// <module>Intermediaries</module>
	/// <threadsafety instance="true" />
    [ComVisible(true)]
    public abstract class MediaSourceCollection<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat, TMediaSourceCollection>
        : Collection<TISource, TMediaSourceCollection>
        where TISource : IMediaSource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISink : IMediaSink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : MediaFormat<TFormat>
        where TMediaSourceCollection : MediaSourceCollection<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat, TMediaSourceCollection>
    {
        /// <summary>
        /// Gets or sets the media sink.
        /// </summary>
        /// <module>Intermediaries</module>
        public TISink Sink
        {
            get;
            set;
        }

		/// <summary>
		/// Initializes an instance of the <see cref="MediaSourceCollection" /> class.
		/// </summary>
		/// <param name="sink">Media sink.</param>
		public MediaSourceCollection(TISink sink)
		{
			Sink = sink;
		}
		
		/// <summary>
        /// Clears the media sink and removes all sources.
        /// </summary>
        /// <module>Intermediaries</module>
		/// <example source="Streaming Playback/Media Relay/Wpf/Media2MediaConnection.xaml.cs" region="RemovingStuff" lang="CS" title="Winforms | Wpf" />
        public void Destroy()
        {
			// RemoveAll runs while the sink is still set, so RemoveSuccess detaches each source
			// from it; the sink is cleared after.
			RemoveAll();
			Sink = default(TISink);
        }

        /// <summary>
        /// Declares what should happen when an adding is successful.
        /// </summary>
        /// <param name="value">Value added successfully.</param>
        /// <module>Intermediaries</module>
        protected override void AddSuccess(TISource value)
        {
            // call base class
            base.AddSuccess(value);

            // add object
            value.AddSink(Sink);
        }

        /// <summary>
        /// Declares what should happen when removing is successful.
        /// </summary>
        /// <param name="value">Value removed successfully.</param>
        /// <module>Intermediaries</module>
        protected override void RemoveSuccess(TISource value)
        {
            // call base class
            base.RemoveSuccess(value);

            // remove object
            value.RemoveSink(Sink);
        }
    }
}
