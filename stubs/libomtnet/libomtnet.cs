// Stand-in for libomtnet, the OMT (Open Media Transport) library: discovery finds no sources, a receiver gets no frames and no receiver connects to a sender.
using System;
using System.Threading;

namespace libomtnet
{
    public enum OMTFrameType { None = 0, Metadata = 1, Video = 2, Audio = 4 }

    public enum OMTPreferredVideoFormat { UYVY = 0, UYVYorBGRA = 1, BGRA = 2 }

    [Flags]
    public enum OMTReceiveFlags { None = 0, Preview = 1 }

    public struct OMTMediaFrame
    {
        public OMTFrameType Type;
        public long Timestamp;
        /// <summary>FourCC of the video data; audio is planar 32-bit float.</summary>
        public int Codec;
        public int SampleRate;
        public int Channels;
        public int SamplesPerChannel;
        public int DataLength;
        public int Width;
        public int Height;
        public int Stride;
        public IntPtr Data;
    }

    public class OMTDiscovery
    {
        static readonly OMTDiscovery instance = new OMTDiscovery();

        public static OMTDiscovery GetInstance()
        {
            return instance;
        }

        public string[] GetAddresses()
        {
            return new string[0];
        }
    }

    public class OMTReceive : IDisposable
    {
        public OMTReceive(string address, OMTFrameType frameTypes, OMTPreferredVideoFormat format, OMTReceiveFlags flags)
        {
        }

        /// <summary>Waits up to timeoutMilliseconds; no sender is reached, so no frame arrives.</summary>
        public bool Receive(OMTFrameType frameType, int timeoutMilliseconds, ref OMTMediaFrame frame)
        {
            Thread.Sleep(timeoutMilliseconds);
            return false;
        }

        public void Dispose()
        {
        }
    }

    public class OMTSend : IDisposable
    {
        public OMTSend(string name)
        {
        }

        /// <summary>No receiver is reached, so the count stays 0.</summary>
        public int Connections
        {
            get { return 0; }
        }

        /// <summary>Takes the frame; with no receiver it goes nowhere. Returns the bytes sent.</summary>
        public int Send(ref OMTMediaFrame frame)
        {
            return 0;
        }

        public void Dispose()
        {
        }
    }
}
