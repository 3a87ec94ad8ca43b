/*
 * Wraps one RTCP packet held in a DataBuffer and exposes its header fields and payload by reading
 * and writing through an Rtcp.Packet built over that buffer. Parse is the entry point for incoming
 * data. It splits a buffer into RTCP packets and turns each one into the most specific frame
 * subclass, chosen by payload type and, for the two feedback payload types, by the last five bits
 * of the first byte. Any packet whose type is not matched is returned as a plain
 * MediaControlFrame, so parsing does not fail on an unknown kind.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Runtime.InteropServices;

namespace VALMEBEX.IceLink
{
  [ComVisible(true)]
  public class MediaControlFrame : Dynamic
  {
    /// <summary>
    /// Always replaced through the DataBuffer setter so that Packet stays in step with it.
    /// </summary>
    private DataBuffer _DataBuffer;
    private Rtcp.Packet Packet;

    public string StreamId { get; internal set; }

    /// <summary>
    /// Minimum buffer size in bytes. Initialize rejects anything shorter, so the header fields
    /// always have bytes behind them.
    /// </summary>
    public static int FixedHeaderLength
    {
      get { return 4; }
    }
    
    public DataBuffer DataBuffer
    {
      get { return _DataBuffer; }
      // Rebuilds Packet over the new buffer. Without this step, the field accessors below would
      // keep working on the old buffer.
      protected set
      {
        _DataBuffer = value;
        Packet = new Rtcp.Packet(_DataBuffer);
      }
    }
    
    public int Version
    {
      get { return Packet.Version; }
      set { Packet.Version = value; }
    }

    public int Byte1Last5Bits
    {
      get { return Packet.Byte1Last5Bits; }
      set { Packet.Byte1Last5Bits = value; }
    }

    public int PayloadType
    {
      get { return Packet.PayloadType; }
      set { Packet.PayloadType = value; }
    }

    public DataBuffer Payload
    {
      get { return Packet.Payload; }
      private set { Packet.Payload = value; }
    }

    /// <summary>
    /// The payload length, with padding included.
    /// </summary>
    public int PayloadLengthWithPadding
    {
      get { return Packet.PayloadLengthWithPadding; }
      protected set { Packet.PayloadLengthWithPadding = value; }
    }

    public MediaControlFrame()
    {
      Initialize(null);
    }

    public MediaControlFrame(DataBuffer buffer)
    {
      Initialize(buffer);
    }

    /// <summary>
    /// A null buffer becomes a fresh 4-byte buffer. A buffer of 3 bytes throws before any field is
    /// touched.
    /// </summary>
    private void Initialize(DataBuffer buffer)
    {
      if (buffer == null)
      {
        buffer = DataBuffer.Allocate(FixedHeaderLength);
      }
      if (buffer.Length < FixedHeaderLength)
      {
        throw new Exception("DataBuffer must be at least " + FixedHeaderLength + " bytes long.");
      }
      DataBuffer = buffer;
    }

    /// <summary>
    /// Null input returns null, not an empty array.
    /// </summary>
    public static MediaControlFrame[] Parse(DataBuffer dataBuffer)
    {
      if (dataBuffer == null)
      {
        return null;
      }
      var packets = Rtcp.Packet.Parse(dataBuffer);
      return Parse(packets);
    }

    /// <summary>
    /// Returns one frame per packet, in the same order. A null entry in the array becomes a null
    /// element in the result.
    /// </summary>
    internal static MediaControlFrame[] Parse(Rtcp.Packet[] packets)
    {
      if (packets == null)
      {
        return null;
      }
      var frames = new List<MediaControlFrame>();
      foreach (var packet in packets)
      {
        frames.Add(Parse(packet));
      }
      return frames.ToArray();
    }

    internal static MediaControlFrame Parse(Rtcp.Packet packet)
    {
      if (packet == null)
      {
        return null;
      }

      var payloadType = packet.PayloadType;
      if (payloadType == SRControlFrame.RegisteredPayloadType)
      {
        return new SRControlFrame(packet.Buffer);
      }
      else if (payloadType == RRControlFrame.RegisteredPayloadType)
      {
        return new RRControlFrame(packet.Buffer);
      }
      else if (payloadType == SdesControlFrame.RegisteredPayloadType)
      {
        return new SdesControlFrame(packet.Buffer);
      }
      else if (payloadType == ByeControlFrame.RegisteredPayloadType)
      {
        return new ByeControlFrame(packet.Buffer);
      }
      else if (payloadType == AppControlFrame.RegisteredPayloadType)
      {
        return new AppControlFrame(packet.Buffer);
      }
      else if (payloadType == RtpControlFrame.RegisteredPayloadType)
      {
        // Under the transport feedback payload type, only generic NACK gets its own subclass.
        // Every other feedback message type falls back to the base frame.
        if (packet.Byte1Last5Bits == GenericNackControlFrame.RegisteredFeedbackMessageType)
        {
          return new GenericNackControlFrame(packet.Buffer);
        }
        else
        {
          return new MediaControlFrame(packet.Buffer);
        }
      }
      else if (payloadType == PayloadSpecificControlFrame.RegisteredPayloadType)
      {
        // For payload-specific feedback, the last five bits of byte 1 select among PLI, FIR, LRR,
        // SLI and REMB.
        var feedbackMessageType = packet.Byte1Last5Bits;
        if (feedbackMessageType == PliControlFrame.RegisteredFeedbackMessageType)
        {
          return new PliControlFrame(packet.Buffer);
        }
        else if (feedbackMessageType == FirControlFrame.RegisteredFeedbackMessageType)
        {
          return new FirControlFrame(packet.Buffer);
        }
        else if (feedbackMessageType == LrrControlFrame.RegisteredFeedbackMessageType)
        {
          return new LrrControlFrame(packet.Buffer);
        }
        else if (feedbackMessageType == SliControlFrame.RegisteredFedbackMessageType)
        {
          return new SliControlFrame(packet.Buffer);
        }
        else if (feedbackMessageType == RembControlFrame.RegisteredFeedbackMessageType)
        {
          return new RembControlFrame(packet.Buffer);
        }
        else
        {
          return new MediaControlFrame(packet.Buffer);
        }
      }
      else
      {
        // An unrecognised payload type still yields a usable base frame over the same buffer.
        return new MediaControlFrame(packet.Buffer);
      }
    }
  }
}
