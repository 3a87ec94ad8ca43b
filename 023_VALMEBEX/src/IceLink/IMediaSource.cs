/*
 * Media source contract, generic over its own interface, matching sink, frame, buffer, buffer
 * collection and format types, so a source and its sinks agree on every type. Control frames
 * arrive through ProcessControlFrames and are announced by OnProcessControlFrames, while SDP media
 * descriptions reach the source from the sink side.
 */
using VALMEBEX.IceLink.Sdp;

namespace VALMEBEX.IceLink
{
    [System.Runtime.InteropServices.ComVisible(true)]
    public interface IMediaSource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat> : IElement, IMediaElement, ISource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISource : IMediaSource<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TISink : IMediaSink<TISource, TISink, TFrame, TBuffer, TBufferCollection, TFormat>
        where TFrame : VALMEBEX.IceLink.MediaFrame<TBuffer, TBufferCollection, TFormat, TFrame>
        where TBuffer : VALMEBEX.IceLink.MediaBuffer<TFormat, TBuffer>
        where TBufferCollection : VALMEBEX.IceLink.MediaBufferCollection<TBuffer, TBufferCollection, TFormat>
        where TFormat : VALMEBEX.IceLink.MediaFormat<TFormat>
    {
        /// <summary>
        /// Fires one or more <see cref="IMediaControlFrame"/> instances to the <see cref="IMediaSource"/>.
        /// </summary>
        event Action1<MediaControlFrame[]> OnProcessControlFrames;

        /// <summary>
        /// Processes one or more <see cref="IMediaControlFrame"/> through the <see cref="IMediaSource"/>.
        /// </summary>
        void ProcessControlFrames(MediaControlFrame[] controlFrames);

        /// <summary>
        /// The two flags mark whether the description is an offer and whether it is the local one.
        /// </summary>
        Error ProcessSdpMediaDescriptionFromSink(MediaDescription mediaDescription, bool isOffer, bool isLocalDescription);
    }
}
