/*
 * Adapts a queue of pushed datagrams to the library's blocking DatagramTransport interface. Push
 * appends a packet and wakes any waiter. Receive copies from the head of the queue, waiting once
 * for up to the given time when it is empty. Send hands a copy of the record to the callback.
 * ReceivedPacketsLock guards the list, and ReceiveLock is the condition waited on.
 */
using System;
using System.Collections.Generic;
using Org.BouncyCastle.Crypto.Tls;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal class UdpTransport : DatagramTransport
	{
		/// <summary>
		/// Limits derive from a 1500-byte MTU. Receive allows a minimal 20-byte IP header plus 8
		/// UDP bytes, 1500 - 20 - 8 = 1472. Send allows up to 84 bytes of IP header, 1500 - 84 - 8
		/// = 1408.
		/// </summary>
		private static int MIN_IP_OVERHEAD = 20;
		private static int MAX_IP_OVERHEAD = MIN_IP_OVERHEAD + 64;
		private static int UDP_OVERHEAD = 8;

		private int ReceiveLimit;
		private int SendLimit;

		private Action1<byte[]> SendCallback;

		private List<DataBuffer> ReceivedPackets = new List<DataBuffer>();

		private object ReceivedPacketsLock = new object();

		private ManagedCondition ReceiveLock;

		public UdpTransport(Action1<byte[]> sendCallback)
		{
			int mtu = 1500;
			ReceiveLimit = mtu - MIN_IP_OVERHEAD - UDP_OVERHEAD;
			SendLimit = mtu - MAX_IP_OVERHEAD - UDP_OVERHEAD;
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

		/// <summary>
		/// Keep is paired with the Free in Pull or Close; the pulse after the list update wakes a
		/// Receive waiting in Halt.
		/// </summary>
		public void Push(DataBuffer packet)
		{
            lock (ReceivedPacketsLock)
            {
				ReceivedPackets.Add(packet);
				packet.Keep();
			}
			lock (ReceiveLock)
			{
				ReceiveLock.Pulse();
			}
		}

		/// <summary>
		/// A packet larger than len is split: the copied front is returned and the rest stays at
		/// the head, e.g. 1000 bytes read into 600 returns 600 and leaves 400. Returns -1 when the
		/// queue is empty.
		/// </summary>
		private int Pull(byte[] buf, int off, int len)
		{
			lock (ReceivedPacketsLock)
			{
				if (ReceivedPackets.Count > 0)
				{
					DataBuffer packet = ReceivedPackets[0];
					int toCopy = MathAssistant.Min(len, packet.Length);
					BitAssistant.Copy(packet.Data, packet.Index, buf, off, toCopy);
					if (toCopy == packet.Length)
					{
						ReceivedPackets.RemoveAt(0);
						packet.Free();
					}
					else
					{
						ReceivedPackets[0] = packet.Subset(toCopy, packet.Length - toCopy);
					}
					return toCopy;
				}
			}
			return -1;
		}

		/// <summary>
		/// Tries once, waits up to waitMillis for a pulse from Push, then tries once more; -1 means
		/// nothing arrived.
		/// </summary>
		public int Receive(byte[] buf, int off, int len, int waitMillis)
		{
			lock (ReceiveLock)
			{
				int received = Pull(buf, off, len);
				if (received != -1)
				{
					return received;
				}

				// Wait for packet to arrive.
				ReceiveLock.Halt(waitMillis);

				int received2 = Pull(buf, off, len);
				if (received2 != -1)
				{
					return received2;
				}
			}

			return -1;
		}

		/// <summary>
		/// Records over SendLimit are still sent whole; the size is only logged.
		/// </summary>
		public void Send(byte[] buf, int off, int len)
		{
			if (len > SendLimit)
			{
				Log.Debug("DTLS attempts to send message that will be fragmented.");
			}
			if (SendCallback != null)
			{
				SendCallback(BitAssistant.SubArray(buf, off, len));
			}
		}

		/// <summary>
		/// Frees every queued packet so none is left held after shutdown.
		/// </summary>
		public void Close()
		{
            lock (ReceivedPacketsLock)
            {
                foreach (DataBuffer packet in ReceivedPackets)
                {
                    packet.Free();
                }
                ReceivedPackets.Clear();
            }
		}
	}
}
