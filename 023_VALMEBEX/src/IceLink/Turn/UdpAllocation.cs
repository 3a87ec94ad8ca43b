/*
 * Ties a TURN allocation to its UDP relay socket, which exchanges datagrams with peers.
 * StartReceiving begins a receive loop once; each completion, success or failure, re-arms the next
 * receive until the relay socket closes or the allocation expires. Each datagram goes to onReceive
 * with the sender's address. SendData relays outbound data through the same socket and reports
 * failure through its return value and out parameter instead of throwing. At least one of the UDP
 * and TCP server sockets must be given.
 */
using System;
using VALMEBEX.IceLink.Stun;

namespace VALMEBEX.IceLink.Turn
{
	internal class UdpAllocation : Allocation
	{
		private Action3<UdpAllocation, TransportAddress, DataBuffer> OnReceive;
		private bool Receiving;

		public DatagramSocket UdpServerSocket { get; private set; }

		public StreamSocket TcpServerSocket { get; private set; }

		public DatagramSocket Socket { get; private set; }

		public override string LocalIPAddress
		{
			get
			{
				return Socket.LocalIPAddress;
			}
		}

		public override string PublicIPAddress
		{
			get
			{
				return Socket.PublicIPAddress;
			}
		}

		public override int LocalPort
		{
			get
			{
				return Socket.LocalPort;
			}
		}

		private object ReceivingLock = new object();

		public UdpAllocation(DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, DataBuffer transactionId, DataBuffer reservation, DatagramSocket socket, TransportAddress clientAddress, string username, string realm, long lifetime, Action3<UdpAllocation, TransportAddress, DataBuffer> onReceive, Action1<TransportAddress> onExpires)
			: base(transactionId, reservation, clientAddress, username, realm, lifetime, onExpires)
		{
			// The base constructor runs first, so its null checks and timer start happen before
			// these checks.
			if (udpServerSocket == null && tcpServerSocket == null)
			{
				throw new Exception("UDP and TCP server sockets cannot both be null.");
			}
			if (socket == null) throw new Exception("Socket cannot be null.");
			if (onReceive == null) throw new Exception("Receive callback cannot be null.");

			UdpServerSocket = udpServerSocket;
			TcpServerSocket = tcpServerSocket;
			Socket = socket;
			OnReceive = onReceive;
		}

		public bool IsClosed
		{
			get
			{
				return Socket.IsClosed;
			}
		}

		/// <summary>
		/// The Receiving flag makes repeated calls start only one loop.
		/// </summary>
		public void StartReceiving()
		{
			lock (ReceivingLock)
			{
				if (Receiving)
				{
					return;
				}
				Receiving = true;
			}

			DoReceive();
		}

		private void DoReceive()
		{
			// Once the loop stops here, StartReceiving cannot restart it because Receiving stays
			// true.
			if (IsClosed || IsExpired)
			{
				return;
			}

			Receive();
		}

		private void Receive()
		{
			try
			{
				Socket.ReceiveAsync(ReceiveSuccess, ReceiveFailure);
			}
			catch (Exception ex)
			{
				if (Log.IsDebugEnabled)
				{
					Log.Debug(String.Format("Could not receive on allocation socket. {0}", ex.Message));
				}

				// A failed ReceiveAsync closes the relay socket, and the loop then stays stopped
				// through IsClosed.
				Socket.Close();
			}
		}

		private void ReceiveSuccess(DataBuffer buffer, string remoteIPAddress, int remotePort)
		{
			// Exceptions from the callback are swallowed so that the next receive is still issued.
			try
			{
				var remoteAddress = new TransportAddress(remoteIPAddress, remotePort);
				OnReceive(this, remoteAddress, buffer);
			}
			catch
			{
				// listen anyway?
			}
			
			DoReceive();
		}

		private void ReceiveFailure(Exception ex)
		{
			DoReceive();
		}

		/// <summary>
		/// Returns true with a null exception on success, or false with the caught exception.
		/// </summary>
		public bool SendData(DataBuffer buffer, TransportAddress remoteAddress, out Exception exception)
		{
			try
			{
				Socket.Send(buffer, remoteAddress.IPAddress, remoteAddress.Port);
				exception = null;
				return true;
			}
			catch (Exception ex)
			{
				exception = ex;
				return false;
			}
		}

		/// <summary>
		/// Stops the expiry timer, closes the relay socket and closes TcpServerSocket when present.
		/// An exception in any step is logged as a warning and skips the steps after it.
		/// </summary>
		public override void Close()
		{
			try
			{
				base.Close();
				Socket.Close();
				if (TcpServerSocket != null) TcpServerSocket.Close();
			}
			catch (Exception ex)
			{
				Log.Warn("UDP allocation was unable to close all associated sockets.", ex);
			}
		}
	}
}
