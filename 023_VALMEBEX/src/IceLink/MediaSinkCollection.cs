using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Generic media sink collection.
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
	public abstract class MediaSinkCollection<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat, TMediaSinkCollection>
		: Collection<TISink, TMediaSinkCollection>
		where TISource : IMediaSource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
		where TISink : IMediaSink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
		where TFrame : MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
		where TBuffer : MediaBuffer<TFormat, TBuffer>
		where TBufferCollection : MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
		where TFormat : MediaFormat<TFormat>
		where TMediaSinkCollection : MediaSinkCollection<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat, TMediaSinkCollection>
	{
		/// <summary>
		/// Gets or sets the media source.
		/// </summary>
		/// <module>Intermediaries</module>
		public TISource Source
		{
			get;
			set;
		}

		/// <summary>
		/// Initializes the MediaSinkCollection by setting the
		/// Source value.
		/// </summary>
		/// <param name="source">Media source.</param>
		public MediaSinkCollection(TISource source)
		{
			Source = source;
		}

		/// <summary>
		/// Clears the media source and removes all sinks.
		/// </summary>
		/// <module>Intermediaries</module>
		public void Destroy()
		{
			// RemoveAll runs while the source is still set, so RemoveSuccess detaches each sink
			// from it; the source is cleared after.
			RemoveAll();
			Source = default(TISource);
		}

		/// <summary>
		/// Declares what should happen when an addition is successful.
		/// </summary>
		/// <param name="value">Value that is added.</param>
		/// <module>Intermediaries</module>
		protected override void AddSuccess(TISink value)
		{
			// call base class
			base.AddSuccess(value);

			// add object
			value.AddSource(Source);
		}

		/// <summary>
		/// Declares what should happen when removal is successful.
		/// </summary>
		/// <param name="value">Value that is removed.</param>
		/// <module>Intermediaries</module>
		protected override void RemoveSuccess(TISink value)
		{
			// call base class
			base.RemoveSuccess(value);

			// remove object
			value.RemoveSource(Source);
		}
	}
}
