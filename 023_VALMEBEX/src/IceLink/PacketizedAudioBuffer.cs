using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  /// <summary>
  /// Represents an buffer of packetized audio data.
  /// </summary>
  [ComVisible(true)]
  public class PacketizedAudioBuffer : AudioBuffer
  {
    /// <summary>
    /// Always true, so anything checking this flag treats the buffer as RTP-packetized data.
    /// </summary>
    internal override bool IsPacketized
    {
      get { return true; }
    }

    /// <summary>
    /// Creates an instance of PacketizedAudioBuffer.
    /// </summary>
    /// <param name="dataBuffers">The audio data.</param>
    /// <param name="format">The audio format.</param>
    /// <param name="rtpHeaders">The RTP headers associated with each data buffer (in the same order).</param>
    public PacketizedAudioBuffer(DataBuffer[] dataBuffers, AudioFormat format, RtpPacketHeader[] rtpHeaders)
      : base(dataBuffers, format)
    {
      // Per the parameter docs, headers pair with dataBuffers by index; this constructor does not
      // check that the two lengths match.
      RtpHeaders = rtpHeaders;
    }

    /// <summary>
    /// Creates an instance of PacketizedAudioBuffer.
    /// </summary>
    /// <param name="dataBuffer">The audio data.</param>
    /// <param name="format">The buffer format.</param>
    /// <param name="rtpHeader">The RTP header.</param>
    public PacketizedAudioBuffer(DataBuffer dataBuffer, AudioFormat format, RtpPacketHeader rtpHeader)
      : base(dataBuffer, format)
    {
      RtpHeader = rtpHeader;
    }

    private PacketizedAudioBuffer()
    {
    }

    /// <summary>
    /// Returns an empty instance of this same type, so base-class copies of the buffer stay
    /// packetized.
    /// </summary>
    protected override AudioBuffer CreateInstance()
    {
      return new PacketizedAudioBuffer();
    }
  }
}
