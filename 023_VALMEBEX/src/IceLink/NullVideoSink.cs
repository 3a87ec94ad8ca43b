/*
 * Acts as a video sink that drops every frame but counts it. ProcessedFrames lets a caller wait
 * for a frame total. The counter, the single waiting promise and its target count are shared
 * between DoProcessFrame and ProcessedFrames under _FrameCountLock. The Update methods expose the
 * protected bitrate, scale, frame-rate, size, encoding and delay properties for direct setting,
 * and control frames can be raised on demand. OutputSynchronizationSource prefers an explicit
 * value and otherwise asks the inputs in order.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  [ComVisible(true)]
  public class NullVideoSink : VideoSink
  {
    private long _FrameCount;
    /// <summary>
    /// One lock covers the counter and the waiting-promise fields, so they change as a unit.
    /// </summary>
    private object _FrameCountLock = new object();
    private Promise<object> _ProcessedFramesPromise;
    /// <summary>
    /// The frame total at which the waiting promise resolves. It is only meaningful while
    /// _ProcessedFramesPromise is not null.
    /// </summary>
    private long _ProcessedFramesPromiseResolveCount;
    /// <summary>
    /// -1 means unset, so the inputs are asked instead.
    /// </summary>
    private long _OutputSynchronizationSource = -1;
    
    /// <summary>
    /// Creates an instance of NullVideoSink.
    /// </summary>
    public NullVideoSink()
    {
    }

    /// <summary>
    /// Creates an instance of NullVideoSink.
    /// </summary>
    /// <param name="inputFormat">The input format.</param>
    public NullVideoSink(VideoFormat inputFormat)
      : base(inputFormat)
    {
    }

    public override string Label
    {
      get
      {
        return String.Format("Null Video Sink ({0})", InputFormat.FullName);
      }
    }

    public void UpdateMinInputBitrate(int minInputBitrate) {
      MinInputBitrate = minInputBitrate;
    }
    public void UpdateMaxInputBitrate(int maxInputBitrate) {
      MaxInputBitrate = maxInputBitrate;
    }
    public void UpdateMinInputScale(double minInputScale) {
      MinInputScale = minInputScale;
    }
    public void UpdateMaxInputScale(double maxInputScale) {
      MaxInputScale = maxInputScale;
    }
    public void UpdateMinInputFrameRate(double minInputFrameRate) {
      MinInputFrameRate = minInputFrameRate;
    }
    public void UpdateMaxInputFrameRate(double maxInputFrameRate) {
      MaxInputFrameRate = maxInputFrameRate;
    }
    public void UpdateMinInputSize(Size minInputSize) {
      MinInputSize = minInputSize;
    }
    public void UpdateMaxInputSize(Size maxInputSize) {
      MaxInputSize = maxInputSize;
    }
    public void UpdateMinInputEncoding(EncodingInfo minInputEncoding) {
      MinInputEncoding = minInputEncoding;
    }
    public void UpdateMaxInputEncoding(EncodingInfo maxInputEncoding) {
      MaxInputEncoding = maxInputEncoding;
    }
    public void UpdateSystemDelay(long systemDelay) {
      SystemDelay = systemDelay;
    }

    public long FrameCount {
      get { return _FrameCount; }
    }

    public void ProcessControlFrame(MediaControlFrame controlFrame) {
      RaiseControlFrame(controlFrame);
    }

    public void ProcessControlFrames(MediaControlFrame[] controlFrames) {
      RaiseControlFrames(controlFrames);
    }


    /// <summary>
    /// Each frame is counted, then checked against the waiting promise's target, both inside the
    /// lock.
    /// </summary>
    protected override void DoProcessFrame(VideoFrame frame, VideoBuffer inputBuffer) {
      lock (_FrameCountLock) {
        _FrameCount++;
        DoProcessFrameWrapper(_ProcessedFramesPromise);
      }
    }

    /// <summary>
    /// Called with the lock held. Clearing the field before dispatch ensures each promise resolves
    /// once. Example: target 10 with 9 frames counted does nothing; the tenth frame gives 10 &gt;=
    /// 10 and resolves.
    /// </summary>
    private void DoProcessFrameWrapper(Promise<object> promise) {
      if (promise != null && _FrameCount >= _ProcessedFramesPromiseResolveCount) {
        _ProcessedFramesPromise = null;
        ManagedThread.Dispatch(() => { promise.Resolve(null); });
      }
    }

    protected override void DoDestroy()
    {
    }

    /// <summary>
    /// Only one waiter is kept: an earlier pending promise is rejected with a "superceded" error.
    /// If the count has already been reached, the new promise resolves immediately; otherwise it is
    /// stored with its target.
    /// </summary>
    public Future<object> ProcessedFrames(long count) {
      var promise = new Promise<object>();
      try {
        lock (_FrameCountLock) {
          var oldPromise = _ProcessedFramesPromise;
          if (oldPromise != null) {
            _ProcessedFramesPromise = null;
            oldPromise.Reject(new Exception("Another call to ProcessedFrames has superceded this one."));
          }

          if (_FrameCount >= count) {
            promise.Resolve(null);
          }
          else {
            _ProcessedFramesPromiseResolveCount = count;
            _ProcessedFramesPromise = promise; 
          }
        }
      }
      catch (Exception ex) {
        promise.Reject(ex);
      }
      return promise;
    }

    /// <summary>
    /// Returns the explicit value, else the first input value that is not -1, else -1.
    /// </summary>
    public long OutputSynchronizationSource
    {
      get
      {
        if (_OutputSynchronizationSource != -1)
        {
          return _OutputSynchronizationSource;
        }

        foreach (var input in Inputs)
        {
          long synchronizationSource = input.OutputSynchronizationSource;
          if (synchronizationSource != -1)
          {
            return synchronizationSource;
          }
        }

        return -1;
      }
      set { _OutputSynchronizationSource = value; }
    }
  }
}
