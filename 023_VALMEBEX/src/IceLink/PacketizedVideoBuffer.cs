using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  /// <summary>
  /// Represents an buffer of packetized video data.
  /// </summary>
  [ComVisible(true)]
  public class PacketizedVideoBuffer : VideoBuffer
  {
    /// <summary>
    /// Always true, so anything checking this flag treats the buffer as RTP-packetized data.
    /// </summary>
    internal override bool IsPacketized
    {
      get { return true; }
    }

    /// <summary>
    /// Creates an instance of PacketizedVideoBuffer.
    /// </summary>
    /// <param name="width">The video width.</param>
    /// <param name="height">The video height.</param>
    /// <param name="dataBuffers">The video data.</param>
    /// <param name="format">The video format.</param>
    /// <param name="rtpHeaders">The RTP headers associated with each data buffer (in the same order).</param>
    public PacketizedVideoBuffer(int width, int height, DataBuffer[] dataBuffers, VideoFormat format, RtpPacketHeader[] rtpHeaders)
      : base(width, height, dataBuffers, format)
    {
      // Per the parameter docs, headers pair with dataBuffers by index; this constructor does not
      // check that the two lengths match.
      RtpHeaders = rtpHeaders;
    }
    
    /// <summary>
    /// Creates an instance of PacketizedVideoBuffer.
    /// </summary>
    /// <param name="width">The video width.</param>
    /// <param name="height">The video height.</param>
    /// <param name="dataBuffer">The video data.</param>
    /// <param name="format">The video format.</param>
    /// <param name="rtpHeader">The RTP header.</param>
    public PacketizedVideoBuffer(int width, int height, DataBuffer dataBuffer, VideoFormat format, RtpPacketHeader rtpHeader)
      : base(width, height, dataBuffer, format)
    {
      RtpHeader = rtpHeader;
    }

    private PacketizedVideoBuffer()
    {
    }

    /// <summary>
    /// Returns an empty instance of this same type, so base-class copies of the buffer stay
    /// packetized.
    /// </summary>
    protected override VideoBuffer CreateInstance()
    {
      return new PacketizedVideoBuffer();
    }
  }
}
