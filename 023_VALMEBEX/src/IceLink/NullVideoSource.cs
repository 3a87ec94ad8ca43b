/*
 * Acts as a video source with no capture of its own. Frames come from ProcessFrame or from
 * GenerateAndProcessRawFrame, which builds a raw frame sized from Config. Target size and frame
 * rate are stored in the base TargetOutputSize and TargetOutputFrameRate. The actual Size and
 * FrameRate fall back to those targets when they have no value of their own, so setting only a
 * target config is enough to make Config usable. Start and stop complete at once, and the stream
 * identifiers fall back to the outputs when not set.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  [ComVisible(true)]
  public class NullVideoSource : VideoSource
  {
    private Size _Size;
    private string _InputRtpStreamId;
    
    /// <summary>
    /// Reads and writes the base TargetOutputSize directly, holding no state of its own.
    /// </summary>
    public virtual Size TargetSize {
      get { return TargetOutputSize; }
      set { TargetOutputSize = value; }
    }

    public virtual Size Size {
      // A null _Size means unset, so the target size is reported instead.
      get { return _Size == null ? TargetSize : _Size; }
      protected set { _Size = value; }
    }
    
		public virtual double TargetFrameRate {
			get { return TargetOutputFrameRate; }
			set { TargetOutputFrameRate = value; }
		}

		public virtual double FrameRate {
			// _FrameRate starts at -1 and is combined with TargetFrameRate through
			// ConstraintUtility.Coalesce.
			get { return ConstraintUtility.Coalesce(_FrameRate, TargetFrameRate); }
			protected set { _FrameRate = value; }
		}

    /// <summary>
    /// Forwards to TargetConfig.
    /// </summary>
    public VideoConfig TargetOutputConfig {
      get { return TargetConfig; }
      protected set { TargetConfig = value; }
    }

    public VideoConfig TargetConfig {
      // Builds a new VideoConfig on every read, so changing the returned object does not change
      // this source.
      get {
        return new VideoConfig(TargetSize, TargetFrameRate);
      }
      set {
        // A null config clears the target size and sets the target frame rate to -1.
        if (value == null) {
          TargetSize = null;
          TargetFrameRate = -1;
          return;
        }

        TargetSize = value.Size;
        TargetFrameRate = value.FrameRate;
      }
    }

    public VideoConfig Config {
      get {
        // Returns null whenever the size is null or the frame rate is -1, which makes
        // GenerateAndProcessRawFrame throw. Example: a target of 640x480 with no size of its own
        // gives a Size of 640x480 through the fallback.
        if (Size == null || FrameRate == -1) {
          return null;
        }

        return new VideoConfig(Size, FrameRate);
      }
      protected set {
        // Clearing mirrors the TargetConfig setter: the size becomes null and the frame rate -1.
        if (value == null) {
          Size = null;
          FrameRate = -1;
          return;
        }

        Size = value.Size;
        FrameRate = value.FrameRate;
      }
    }

    public override string Label
    {
      get {
        return String.Format("Null Video Source ({0})", OutputFormat.FullName);
      }
    }
    
    public void UpdateMinOutputBitrate(int minOutputBitrate)
    {
      MinOutputBitrate = minOutputBitrate;
    }
    public void UpdateMaxOutputBitrate(int maxOutputBitrate)
    {
      MaxOutputBitrate = maxOutputBitrate;
    }
    public void UpdateTargetOutputBitrate(int targetOutputBitrate)
    {
      TargetOutputBitrate = targetOutputBitrate;
    }
    public void UpdateMinOutputScale(double minOutputScale)
    {
      MinOutputScale = minOutputScale;
    }
    public void UpdateMaxOutputScale(double maxOutputScale)
    {
      MaxOutputScale = maxOutputScale;
    }
    public void UpdateTargetOutputScale(double targetOutputScale)
    {
      TargetOutputScale = targetOutputScale;
    }
    public void UpdateMinOutputFrameRate(double minOutputFrameRate)
    {
      MinOutputFrameRate = minOutputFrameRate;
    }
    public void UpdateMaxOutputFrameRate(double maxOutputFrameRate)
    {
      MaxOutputFrameRate = maxOutputFrameRate;
    }
    public void UpdateTargetOutputFrameRate(double targetOutputFrameRate)
    {
      TargetOutputFrameRate = targetOutputFrameRate;
    }
    public void UpdateMinOutputSize(Size minOutputSize)
    {
      MinOutputSize = minOutputSize;
    }
    public void UpdateMaxOutputSize(Size maxOutputSize)
    {
      MaxOutputSize = maxOutputSize;
    }
    public void UpdateTargetOutputSize(Size targetOutputSize)
    {
      TargetOutputSize = targetOutputSize;
    }
    public void UpdateMinOutputEncoding(EncodingInfo minOutputEncoding)
    {
      MinOutputEncoding = minOutputEncoding;
    }
    public void UpdateMaxOutputEncoding(EncodingInfo maxOutputEncoding)
    {
      MaxOutputEncoding = maxOutputEncoding;
    }
    public void UpdateTargetOutputEncoding(EncodingInfo targetOutputEncoding)
    {
      TargetOutputEncoding = targetOutputEncoding;
    }
    public void UpdateSystemDelay(long systemDelay)
    {
      SystemDelay = systemDelay;
    }
    public void UpdateOutputSynchronizable(bool outputSynchronizable)
    {
      OutputSynchronizable = outputSynchronizable;
    }
    
    /// <summary>
    /// -1 marks the frame rate as unset.
    /// </summary>
    private double _FrameRate = -1;
    /// <summary>
    /// -1 means unset, so the outputs are asked instead.
    /// </summary>
    private long _InputSynchronizationSource = -1;

    /// <summary>
    /// Creates an instance of NullVideoSource.
    /// </summary>
    /// <param name="outputFormat">The output format.</param>
    public NullVideoSource(VideoFormat outputFormat)
      : base(outputFormat)
    {
    }
    /// <summary>
    /// Creates an instance of NullVideoSource.
    /// </summary>
    /// <param name="outputFormat">The output format.</param>
    /// <param name="config">The output configuration.</param>
    public NullVideoSource(VideoFormat outputFormat, VideoConfig config)
      : base(outputFormat)
    {
      // Only the target is set here. Size comes from it through the Size fallback.
      TargetConfig = config;
    }

    /// <summary>
    /// Virtual so that subclasses can act on a frame before it is raised.
    /// </summary>
    public virtual void ProcessFrame(VideoFrame frame) {
      RaiseFrame(frame);
    }

    /// <summary>
    /// Requires an uncompressed output format and a non-null Config; each check throws before a
    /// frame is built.
    /// </summary>
    public void GenerateAndProcessRawFrame() {
      if (OutputFormat.IsCompressed)
      {
        throw new Exception("Cannot generate a raw frame. Output format is compressed.");
      }

      if (Config == null)
      {
        throw new Exception("Cannot generate a raw frame. Config has not been set.");
      }

      // Width and height come from Config, and the format name is passed so the generated frame
      // matches the output format.
      ProcessFrame(VideoFrame.GenerateFrame(Config.Width, Config.Height, OutputFormat.Name));
    }

    protected override Future<object> DoStart()
    {
      // There is nothing to open or close, so both start and stop return resolved futures.
      return PromiseBase<object>.ResolveNow();
    }
    protected override Future<object> DoStop()
    {
      return PromiseBase<object>.ResolveNow();
    }
    protected override void DoDestroy()
    {
    }

    /// <summary>
    /// Returns the explicit value, else the first output value that is not -1, else -1.
    /// </summary>
    public long InputSynchronizationSource
    {
      get {
        if (_InputSynchronizationSource != -1) {
          return _InputSynchronizationSource;
        }

        foreach (var output in Outputs) {
          long synchronizationSource = output.InputSynchronizationSource;
          if (synchronizationSource != -1) {
            return synchronizationSource;
          }
        }

        return -1;
      }
      set { _InputSynchronizationSource = value; }
    }

    /// <summary>
    /// Null means unset; the first output with a value that is not null supplies one.
    /// </summary>
    public string InputRtpStreamId
    {
      get {
        if (_InputRtpStreamId != null)
        {
          return _InputRtpStreamId;
        }

        foreach (var output in Outputs)
        {
          string inputRtpStreamId = output.InputRtpStreamId;
          if (inputRtpStreamId != null) {
            return inputRtpStreamId;
          }
        }

        return null;
      }
      set { _InputRtpStreamId = value; }
    }
	}
}
