/*
 * Acts as an audio source that captures nothing itself. Frames enter only through ProcessFrame,
 * either supplied by the caller or produced as a generated PCM frame, and are raised to the
 * outputs. Start and stop complete at once. The Update methods set protected base properties from
 * outside. InputSynchronizationSource and InputRtpStreamId use an explicit value when set and
 * otherwise take the first one found on an output.
 */
using System;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  [ComVisible(true)]
  public class NullAudioSource : AudioSource
  {
    /// <summary>
    /// Null means unset, which makes InputRtpStreamId ask the outputs.
    /// </summary>
    private string _InputRtpStreamId;

    public override string Label
    {
      get
      {
        return String.Format("Null Audio Source ({0})", OutputFormat.FullName);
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
    /// -1 means unset, which makes InputSynchronizationSource ask the outputs.
    /// </summary>
    private long _InputSynchronizationSource = -1;
    
    /// <summary>
    /// Creates an instance of NullAudioSource.
    /// </summary>
    /// <param name="outputFormat">The output format.</param>
    public NullAudioSource(AudioFormat outputFormat)
      : base(outputFormat)
    {
    }

    /// <summary>
    /// Virtual so that subclasses can intercept frames before they are raised.
    /// </summary>
    public virtual void ProcessFrame(AudioFrame frame) {
      RaiseFrame(frame);
    }

    /// <summary>
    /// Uses a default duration of 20, which is passed through to AudioFrame.GeneratePcmFrame.
    /// </summary>
    public void GenerateAndProcessPcmFrame() {
      GenerateAndProcessPcmFrame(20);
    }

    public void GenerateAndProcessPcmFrame(int duration) {
      // Generation only applies to PCM output; a compressed format throws before any frame is
      // built.
      if (!OutputFormat.IsPcm) {
        throw new Exception("Cannot generate a PCM frame. Source output format is not PCM.");
      }

      ProcessFrame(AudioFrame.GeneratePcmFrame(duration, Config));
    }

    /// <summary>
    /// There is no device to open, so start and stop return already-resolved futures.
    /// </summary>
    protected override Future<object> DoStart()
    {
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
    /// Example: with nothing set and outputs reporting -1 and then 1234, the getter returns 1234.
    /// If every output reports -1, it returns -1.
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
    /// The first output with a value that is not null wins, in the order Outputs lists them.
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
