/*
 * Counts rendered video buffers without showing them, and lets a caller wait until a given count
 * is reached. RenderedFrames stores at most one pending promise with its target count, and each
 * RenderBuffer call checks that target under the same lock. A newer wait rejects the older one.
 * The resolve itself is dispatched with ManagedThread.Dispatch.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
    [ComVisible(true)]
    public class NullViewSink<T> : ViewSink<T>
    {
        public override T View
        {
            get
            {
                return _View;
            }
        }
        private T _View;

        public override LayoutScale ViewScale
        {
            get;
            set;
        }

        public override bool ViewMirror
        {
            get;
            set;
        }

        /// <summary>
        /// A human-readable label.
        /// </summary>
        public override string Label
        {
            get
            {
                return "Null View Sink";
            }
        }

        /// <summary>
        /// Updates the minimum input bitrate.
        /// </summary>
        public void UpdateMinInputBitrate(int minInputBitrate)
        {
            MinInputBitrate = minInputBitrate;
        }

        /// <summary>
        /// Updates the maximum input bitrate.
        /// </summary>
        public void UpdateMaxInputBitrate(int maxInputBitrate)
        {
            MaxInputBitrate = maxInputBitrate;
        }

        public long FrameCount
        {
            get
            {
                return _FrameCount;
            }
        }
        private long _FrameCount;
        /// <summary>
        /// Guards _FrameCount, the pending promise and its target together, so a frame cannot slip
        /// between the check and the store in RenderedFrames.
        /// </summary>
        private object _FrameCountLock = new object();
        private Promise<object> _RenderedFramesPromise;
        private long _RenderedFramesPromiseResolveCount;

        public NullViewSink()
            : base()
        {
        }

        public NullViewSink(VideoFormat inputFormat)
            : base(inputFormat)
        {
        }

        /// <summary>
        /// The increment and the target check run under one lock so that the count that triggers
        /// resolution is the one just reached.
        /// </summary>
        protected override void RenderBuffer(VideoBuffer inputBuffer)
        {
            lock (_FrameCountLock)
            {
                _FrameCount++;
                RenderBufferWrapper(_RenderedFramesPromise);
            }
        }

        /// <summary>
        /// Example: RenderedFrames(3) at count 1 waits; the third rendered buffer makes 3 &gt;= 3
        /// and resolves it.
        /// </summary>
        private void RenderBufferWrapper(Promise<object> promise)
        {
            if (promise != null && _FrameCount >= _RenderedFramesPromiseResolveCount)
            {
                // Cleared before dispatch so later frames find no promise and cannot resolve it a
                // second time.
                _RenderedFramesPromise = null;
                ManagedThread.Dispatch(() =>
                    {
                        promise.Resolve(null);
                    });
            }
        }

        /// <summary>
        /// A count already reached, including zero or a negative value, resolves immediately
        /// without storing anything.
        /// </summary>
        public Future<object> RenderedFrames(long count)
        {
            Promise<object> promise = new Promise<object>();

            try
            {
                lock (_FrameCountLock)
                {
                    var oldRenderedFramesPromise = _RenderedFramesPromise;
                    if (oldRenderedFramesPromise != null)
                    {
                        _RenderedFramesPromise = null;
                        // Only one waiter is kept; the previous promise is rejected rather than
                        // left pending forever.
                        oldRenderedFramesPromise.Reject(new Exception("Another call to RenderedFrames has superceded this one."));
                    }

                    if (_FrameCount >= count)
                    {
                        promise.Resolve(null);
                    }
                    else
                    {
                        _RenderedFramesPromiseResolveCount = count;
                        _RenderedFramesPromise = promise;
                    }
                }
            }
            catch (Exception ex)
            {
                promise.Reject(ex);
            }

            return promise;
        }
    }
}
