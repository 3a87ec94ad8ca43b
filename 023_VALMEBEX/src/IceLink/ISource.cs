using System.Linq;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface ISource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat> : IElement
        where TISource : ISource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISink : ISink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : VALMEBEX.IceLink.MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : VALMEBEX.IceLink.MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : VALMEBEX.IceLink.MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : VALMEBEX.IceLink.MediaFormat<TFormat>
    {
        /// <summary>
        /// Gets the expected output format.
        /// </summary>
        TFormat OutputFormat 
        {
            get;
        }

        /// <summary>
        /// Gets the sink, i.e. the first sink in the sinks collection.
        /// </summary>
        TISink Sink
        {
            get;
        }

        /// <summary>
        /// Gets the sinks.
        /// </summary>
        TISink[] Sinks
        {
            get;
        }

        /// <summary>
        /// Adds a sink.
        /// </summary>
        void AddSink(TISink sink);

        /// <summary>
        /// Adds several sinks.
        /// </summary>
        void AddSinks(TISink[] sinks);

        /// <summary>
        /// Removes a sink.
        /// </summary>
        /// <returns>
        /// True if the sink was removed, false otherwise.
        /// </returns>
        bool RemoveSink(TISink sink);

        /// <summary>
        /// Removes several sinks.
        /// </summary>
        /// <returns>
        /// True if the sinks were removed, false otherwise.
        /// </returns>
        bool RemoveSinks(TISink[] sinks);

        /// <summary>
        /// Removes all sinks.
        /// </summary>
        void RemoveSinks();

        /// <summary>
        /// Gets the JSON representation of the pipeline from sink.
        /// </summary>
        string PipelineJsonFromSink
        {
            get;
        }
    }
}
