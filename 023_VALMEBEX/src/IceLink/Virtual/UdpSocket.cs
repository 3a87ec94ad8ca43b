/*
 * Simulates a UDP datagram socket over a VirtualAdapter. Send passes the adapter a packet carrying
 * a copy of the payload and the SendDelay value. Receiving takes any packet sent to the bound
 * port, whatever its source. The socket binds lazily to any address and port on the first Send or
 * Receive. ReceiveAsync runs a blocking receive on ManagedThread.Dispatch and reports the payload
 * with the sender's address and port.
 */
using System;

namespace VALMEBEX.IceLink.Virtual
{
	internal class UdpSocket : DatagramSocket
	{
		private bool _IsClosed;
		private VirtualAdapter VirtualAdapter;
		private bool _IPv6;
		private int _LocalPort;
		private string _LocalIPAddress;

		public override bool IsClosed
		{
			get
			{
				return _IsClosed;
			}
		}

		public override bool IPv6
		{
			get
			{
				return _IPv6;
			}
		}

		public override int MaxQueuedPackets { get; set; }

		public override int LocalPort
		{
			get
			{
				return _LocalPort;
			}
		}

		public override string LocalIPAddress
		{
			get
			{
				return _LocalIPAddress;
			}
		}

		public int SendDelay { get; set; }

		/// <summary>
		/// Sets ipv6 to false by default.
		/// </summary>
		public UdpSocket(VirtualAdapter adapter)
			: this(adapter, false)
		{ }

		public UdpSocket(VirtualAdapter adapter, bool ipv6)
		{
			VirtualAdapter = adapter;
			_IPv6 = ipv6;
		}

		public bool Bind()
		{
			var addressInUse = false;
			return Bind(out addressInUse);
		}

		public bool Bind(out bool addressInUse)
		{
			return Bind((string)null, out addressInUse);
		}

		public bool Bind(string ipAddress)
		{
			var addressInUse = false;
			return Bind(ipAddress, out addressInUse);
		}

		public bool Bind(string ipAddress, out bool addressInUse)
		{
			return Bind(ipAddress, 0, out addressInUse);
		}

		public bool Bind(int port)
		{
			var addressInUse = false;
			return Bind(port, out addressInUse);
		}

		public bool Bind(int port, out bool addressInUse)
		{
			return Bind(null, port, out addressInUse);
		}

		public bool Bind(string ipAddress, int port)
		{
			var addressInUse = false;
			return Bind(ipAddress, port, out addressInUse);
		}

		/// <summary>
		/// All Bind overloads end here. A null address and port 0 leave the choice to the adapter,
		/// which writes the result into the out fields.
		/// </summary>
		public override bool Bind(string ipAddress, int port, out bool addressInUse)
		{
			return VirtualAdapter.Bind(ProtocolType.Udp, ipAddress, port, out addressInUse, out _LocalIPAddress, out _LocalPort);
		}

		/// <summary>
		/// An empty LocalIPAddress marks an unbound socket, which is then bound to any address and
		/// port, or an exception is thrown.
		/// </summary>
		private void VerifyBound()
		{
			if (String.IsNullOrEmpty(LocalIPAddress))
			{
				var addressInUse = false;
				if (!Bind(out addressInUse))
				{
					throw new Exception("No ports available.");
				}
			}
		}

		/// <summary>
		/// Returns null in every case, whatever the adapter does with the packet.
		/// </summary>
		public override Error Send(DataBuffer buffer, string ipAddress, int port)
		{
			VerifyBound();
			VirtualAdapter.Send(new Packet(SendDelay)
			{
				ProtocolType = ProtocolType.Udp,
				SourceIPAddress = LocalIPAddress,
				SourcePort = LocalPort,
				DestinationIPAddress = ipAddress,
				DestinationPort = port,
				Payload = buffer.Copy(),
			});
			return null;
		}

		/// <summary>
		/// Polls with a timeout of 1 until a packet arrives or the socket is closed, so a waiting
		/// call ends once Close sets the flag.
		/// </summary>
		public Packet Receive()
		{
			while (!IsClosed)
			{
				var packet = Receive(1);
				if (packet != null)
				{
					return packet;
				}
			}
			return null;
		}

		/// <summary>
		/// Takes the next Data packet for the bound port from any source, or null if none arrives
		/// within the timeout.
		/// </summary>
		public Packet Receive(int timeout)
		{
			VerifyBound();

			return VirtualAdapter.Receive(LocalPort, null, 0, ProtocolType.Udp, timeout, PacketType.Data);
		}

		/// <summary>
		/// Uses the blocking Receive that checks for closing, so the dispatched work lasts until a
		/// datagram arrives or the socket closes.
		/// </summary>
		public override void ReceiveAsync(Action3<DataBuffer, string, int> onSuccess, Action1<Exception> onFailure)
		{
			ManagedThread.Dispatch(() =>
				{
					try
					{
						var packet = Receive();
						if (packet == null)
						{
							if (_IsClosed)
							{
								RaiseReceiveFailure(onFailure, new Exception("Socket closed."));
							}
							else
							{
								RaiseReceiveFailure(onFailure, new Exception("Receive timed out."));
							}
						}
						else
						{
							RaiseReceiveSuccess(onSuccess, packet.Payload, packet.SourceIPAddress, packet.SourcePort);
						}
					}
					catch (Exception ex)
					{
						RaiseReceiveFailure(onFailure, ex);
					}
				});
		}

		/// <summary>
		/// Unbinds the port and then marks the socket closed, which ends the polling loop in
		/// Receive.
		/// </summary>
		public override void Close()
		{
			VirtualAdapter.Unbind(ProtocolType.Udp, _LocalPort);
			_IsClosed = true;
		}

		public override string ToString()
		{
			return String.Format("{0}:{1}", LocalIPAddress, LocalPort.ToString());
		}
	}
}
