/*
 * Adapts pushed-in packets to the blocking DatagramTransport that Bouncy Castle DTLS reads
 * through. Push queues and retains each packet and pulses a condition, and Receive takes from the
 * queue head, waiting once on that condition when the queue is empty. Send passes each slice to
 * the constructor's callback, and Close frees anything still queued.
 */
namespace VALMEBEX.IceLink.Dtls
{
    internal class UdpTransport : Org.BouncyCastle.Crypto.Tls.DatagramTransport
    {
        private static int MIN_IP_OVERHEAD = 20;
        private static int MAX_IP_OVERHEAD = MIN_IP_OVERHEAD + 64;
        private static int UDP_OVERHEAD = 8;

        private int ReceiveLimit;
        private int SendLimit;
        private System.Collections.Generic.List<DataBuffer> ReceivedPackets = new System.Collections.Generic.List<DataBuffer>();
        private object ReceivedPacketsLock = new object();
        private Action1<byte[]> SendCallback;
        private ManagedCondition ReceiveLock;

        public UdpTransport(Action1<byte[]> sendCallback)
        {
            int MTU = 1500;
            // With the fixed 1500-byte MTU and the smallest IP header, this is 1500 - 20 - 8 =
            // 1472 bytes.
            ReceiveLimit = MTU - MIN_IP_OVERHEAD - UDP_OVERHEAD;
            // With the largest IP header, this is 1500 - 84 - 8 = 1408 bytes.
            SendLimit = MTU - MAX_IP_OVERHEAD - UDP_OVERHEAD;

            SendCallback = sendCallback;
            ReceiveLock = new ManagedCondition();
        }

        public int GetReceiveLimit()
        {
            return ReceiveLimit;
        }
        
        public int GetSendLimit()
        {
            return SendLimit;
        }
        
        public void Push(DataBuffer packet) 
        {
            lock (ReceivedPacketsLock)
            {
                ReceivedPackets.Add(packet);
                // Each Keep here is balanced by the Free in Pull once the packet is fully read, or
                // by the Free in Close.
                packet.Keep();
            }
            lock (ReceiveLock)
            {
                ReceiveLock.Pulse();
            }
        }
        
        private int Pull(byte[] buf, int off, int len)
        {
            lock (ReceivedPacketsLock)
            {
                if (ReceivedPackets.Count > 0)
                {
                    DataBuffer receivedPacket = ReceivedPackets[0];
                    // A packet larger than len is read in pieces: with len 1000 and a 1200-byte
                    // packet, 1000 bytes are copied and a 200-byte subset stays at the head for
                    // the next call.
                    int readSize = MathAssistant.Min(len, receivedPacket.Length);
                    BitAssistant.Copy(receivedPacket.Data, receivedPacket.Index, buf, off, readSize);
                    if (readSize == receivedPacket.Length)
                    {
                        ReceivedPackets.RemoveAt(0);
                        receivedPacket.Free();
                    }
                    else
                    {
                        ReceivedPackets[0] = receivedPacket.Subset(readSize, receivedPacket.Length - readSize);
                    }
                    return readSize;
                }
            }
            return -1;
        }

        public int Receive(byte[] buf, int off, int len, int waitMillis)
        {
            lock (ReceiveLock)
            {
                int readSize = Pull(buf, off, len);
                if (readSize != -1)
                {
                    return readSize;
                }
                // Push needs ReceiveLock to pulse, so it cannot signal between the empty Pull
                // above and this single wait.
                ReceiveLock.Halt(waitMillis);
                readSize = Pull(buf, off, len);
                if (readSize != -1)
                {
                    return readSize;
                }
            }
            return -1;
        }

        public void Send(byte[] buf, int off, int len)
        {
            if (len > SendLimit)
            {
                // Oversized sends are only logged, not refused.
                Log.Debug("DTLS attempts to send message that will be fragmented.");
            }
            if (SendCallback != null)
            {
                SendCallback(BitAssistant.SubArray(buf, off, len));
            }
        }

        public void Close()
        {
            lock (ReceivedPacketsLock)
            {
                foreach (DataBuffer receivedPacket in ReceivedPackets)
                {
                    receivedPacket.Free();
                }
                ReceivedPackets.Clear();
            }
        }
    }
}
