using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IMediaSink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat> : IElement, IMediaElement, ISink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISource : IMediaSource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISink : IMediaSink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : VALMEBEX.IceLink.MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : VALMEBEX.IceLink.MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : VALMEBEX.IceLink.MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : VALMEBEX.IceLink.MediaFormat<TFormat>
    {
        /// <summary>
        /// Fires one or more <see cref="IMediaFrame"/> instances to the <see cref="IMediaSink"/>.
        /// </summary>
        event Action1<TFrame> OnProcessFrame;

        /// <summary>
        /// Processes a single <see cref="TFrame"/> through the <see cref="IMediaSink"/>.
        /// </summary>
        /// <returns>
        /// True if the <paramref name="frame"/> should be sent, false otherwise.
        /// </returns>
        bool ProcessFrame(TFrame frame);

        /// <summary>
        /// Lets the sink react to an SDP media description coming from the source side. Returns an
        /// error object describing any failure.
        /// </summary>
        Error ProcessSdpMediaDescriptionFromSource(MediaDescription mediaDescription, bool isOffer, bool isLocalDescription);
    }
}
