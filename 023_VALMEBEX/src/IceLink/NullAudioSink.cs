/*
 * Acts as an audio sink that drops every frame but counts it, so callers can wait until a given
 * number of frames has arrived. _FrameCount and the single pending promise are shared between
 * DoProcessFrame and ProcessedFrames and are only changed under _FrameCountLock. The Update
 * methods set protected base properties from outside, and ProcessControlFrame(s) raise control
 * frames as if this sink had produced them. OutputSynchronizationSource uses an explicit value if
 * one is set and otherwise asks the inputs.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  /// <summary>
  /// Represents an audio sink that processes frames and streams.
  /// </summary>
  [ComVisible(true)]
  public class NullAudioSink : AudioSink
  {
    private long _FrameCount;
    /// <summary>
    /// Guards _FrameCount, _ProcessedFramesPromise and _ProcessedFramesPromiseResolveCount
    /// together.
    /// </summary>
    private object _FrameCountLock = new object();
    /// <summary>
    /// Holds at most one waiting promise; a newer ProcessedFrames call replaces it.
    /// </summary>
    private Promise<object> _ProcessedFramesPromise;
    private long _ProcessedFramesPromiseResolveCount;
    /// <summary>
    /// -1 means "not set", which makes the getter fall back to the inputs.
    /// </summary>
    private long _OutputSynchronizationSource = -1;

    /// <summary>
    /// Creates an instance of NullAudioSink.
    /// </summary>
    public NullAudioSink()
    {
    }

    /// <summary>
    /// Creates an instance of NullAudioSink.
    /// </summary>
    /// <param name="inputFormat">The input format.</param>
    public NullAudioSink(AudioFormat inputFormat)
      : base(inputFormat)
    {
    }

    public override string Label
    {
      get
      {
        return String.Format("Null Audio Sink ({0})", InputFormat.FullName);
      }
    }

    public void UpdateMinInputBitrate(int minInputBitrate) {
      MinInputBitrate = minInputBitrate;
    }
    public void UpdateMaxInputBitrate(int maxInputBitrate) {
      MaxInputBitrate = maxInputBitrate;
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
    /// The count is increased and checked under one lock, so a concurrent ProcessedFrames call
    /// cannot miss a frame.
    /// </summary>
    protected override void DoProcessFrame(AudioFrame frame, AudioBuffer inputBuffer) {
      lock (_FrameCountLock) {
        _FrameCount++;
        DoProcessFrameWrapper(_ProcessedFramesPromise);
      }
    }

    /// <summary>
    /// Runs only while the lock is held. The field is cleared before dispatching, so later frames
    /// cannot resolve the same promise again. Example: after ProcessedFrames(5) with 3 frames seen,
    /// the fifth frame gives 5 &gt;= 5 and resolves it.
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
    /// Any earlier pending promise is rejected first. A count already reached, such as 0, resolves
    /// at once.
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
    /// Returns the explicit value if set, else the first input's value that is not -1, else -1.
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
