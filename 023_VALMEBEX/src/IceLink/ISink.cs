using System.Linq;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface ISink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat> : IElement
        where TISource : ISource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISink : ISink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : VALMEBEX.IceLink.MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : VALMEBEX.IceLink.MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : VALMEBEX.IceLink.MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : VALMEBEX.IceLink.MediaFormat<TFormat>
    {
        /// <summary>
        /// Gets whether or not this sink is disabled.
        /// </summary>
        bool Disabled
        {
            get;
        }

        /// <summary>
        /// Gets the expected input format.
        /// </summary>
        TFormat InputFormat
        {
            get;
        }

        /// <summary>
        /// Gets the source, i.e. the last source in the sources collection.
        /// </summary>
        TISource Source
        {
            get;
        }

        /// <summary>
        /// Gets the sources.
        /// </summary>
        TISource[] Sources
        {
            get;
        }

        /// <summary>
        /// Adds a source.
        /// </summary>
        void AddSource(TISource source);

        /// <summary>
        /// Adds several sources.
        /// </summary>
        void AddSources(TISource[] sources);

        /// <summary>
        /// Removes a source.
        /// </summary>
        /// <returns>
        /// True if the source was removed, false otherwise.
        /// </returns>
        bool RemoveSource(TISource source);

        /// <summary>
        /// Removes several sources.
        /// </summary>
        /// <returns>
        /// True if the sources were removed, false otherwise.
        /// </returns>
        bool RemoveSources(TISource[] sources);

        /// <summary>
        /// Removes all sources.
        /// </summary>
        void RemoveSources();

        /// <summary>
        /// Gets the JSON representation of the pipeline from source.
        /// </summary>
        string PipelineJsonFromSource
        {
            get;
        }
    }
}
