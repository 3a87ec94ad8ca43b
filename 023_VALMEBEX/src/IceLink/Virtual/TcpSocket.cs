/*
 * Simulates a TCP stream socket over a VirtualAdapter by exchanging typed packets. A client sends
 * Connect and waits for ConnectAck, and a listening server waits for Connect and replies with
 * ConnectAck. Each Data packet is acknowledged with DataAck before Send returns, so one message is
 * in flight at a time. Three roles share the class: a client, a listener, and an accepted socket
 * that Accept creates with _AcceptSocket pointing at the listener and sharing its local address
 * and port. Sockets bind lazily, and the async methods run the blocking ones on
 * ManagedThread.Dispatch.
 */
using System;

namespace VALMEBEX.IceLink.Virtual
{
	internal class TcpSocket : StreamSocket
	{
		private bool _IsClosed;
		private VirtualAdapter VirtualAdapter;
		private bool _Server;
		private bool _Secure;
		private bool _IPv6;
		private int _LocalPort;
		private string _LocalIPAddress;
		private int _RemotePort;
		private string _RemoteIPAddress;
		private string _RemoteHostname;
		/// <summary>
		/// Non-null only on sockets returned by Accept. It stops them from binding, accepting or
		/// connecting, and keeps Close from unbinding the port they share with the listener.
		/// </summary>
		private TcpSocket _AcceptSocket;

		public override bool IsClosed
		{
			get
			{
				return _IsClosed;
			}
		}

		public override bool Server
		{
			get
			{
				return _Server;
			}
		}

		public override bool Secure
		{
			get
			{
				return _Secure;
			}
		}

		public override bool IPv6
		{
			get
			{
				return _IPv6;
			}
		}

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

		public override int RemotePort
		{
			get
			{
				return _RemotePort;
			}
		}

		public override string RemoteIPAddress
		{
			get
			{
				return _RemoteIPAddress;
			}
		}

		public override string RemoteHostname
		{
			get
			{
				return _RemoteHostname;
			}
		}

		public int SendDelay { get; set; }

		public string LocalHostname { get; set; }

		public TcpSocket(VirtualAdapter adapter, bool server, bool ipv6, bool secure)
		{
			VirtualAdapter = adapter;
			_Server = server;
			_IPv6 = ipv6;
			_Secure = secure;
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
		/// Every other Bind overload ends here, with null meaning any address and 0 meaning any
		/// port. The adapter writes the chosen address and port into the out fields.
		/// </summary>
		public override bool Bind(string ipAddress, int port, out bool addressInUse)
		{
			if (_AcceptSocket != null)
			{
				throw new Exception("Accepted server sockets cannot bind.");
			}
			return VirtualAdapter.Bind(ProtocolType.Tcp, ipAddress, port, out addressInUse, out _LocalIPAddress, out _LocalPort);
		}

		/// <summary>
		/// An empty LocalIPAddress marks an unbound socket, which is then bound to any address and
		/// port.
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

		public StreamSocket Accept()
		{
			return Accept(-1);
		}

		/// <summary>
		/// Returns null when no Connect arrives within the timeout or when its destination hostname
		/// does not fit this listener. Secure listeners need it to equal LocalHostname, and plain
		/// ones need it to be null.
		/// </summary>
		public StreamSocket Accept(int timeout)
		{
			if (!Server)
			{
				throw new Exception("Client sockets cannot accept.");
			}

			if (_AcceptSocket != null)
			{
				throw new Exception("Accepted server sockets cannot accept.");
			}

			if (Secure && LocalHostname == null)
			{
				throw new Exception("Server server sockets require a local hostname.");
			}

			VerifyBound();

			// Accepts a Connect from any source sent to this port.
			var packet = VirtualAdapter.Receive(LocalPort, null, 0, ProtocolType.Tcp, timeout, PacketType.Connect);
			if (packet == null)
			{
				return null;
			}

			if ((Secure && packet.DestinationHostname != LocalHostname) ||
			    (!Secure && packet.DestinationHostname != null))
			{
				return null;
			}

			// A false result from Send is treated as the client having gone away.
			if (!VirtualAdapter.Send(new Packet()
				{
					Type = PacketType.ConnectAck,
					ProtocolType = ProtocolType.Tcp,
					SourceIPAddress = LocalIPAddress,
					SourcePort = LocalPort,
					DestinationIPAddress = packet.SourceIPAddress,
					DestinationPort = packet.SourcePort,
				}))
			{
				throw new Exception("Client aborted connect.");
			}

			// The accepted socket copies the listener's Server flag, so VerifyConnected tells them
			// apart only by _AcceptSocket.
			return new TcpSocket(VirtualAdapter, Server, IPv6, Secure)
				{
					_AcceptSocket = this,
					_LocalIPAddress = LocalIPAddress,
					_LocalPort = LocalPort,
					_RemoteIPAddress = packet.SourceIPAddress,
					_RemotePort = packet.SourcePort,
				};
		}

		/// <summary>
		/// onSuccess is raised after every Accept that does not throw, even one that returned null,
		/// and onSocket only when a socket was produced.
		/// </summary>
		public override void AcceptAsync(Action0 onSuccess, Action1<Exception> onFailure, Action1<StreamSocket> onSocket)
		{
			ManagedThread.Dispatch(() =>
				{
					try
					{
						var socket = Accept();
						RaiseAcceptSuccess(onSuccess);
						if (socket != null)
						{
							RaiseAcceptSocket(onSocket, socket);
						}
					}
					catch (Exception ex)
					{
						RaiseAcceptFailure(onFailure, ex);
					}
				});
		}

		/// <summary>
		/// Returns false when the Connect cannot be sent or no ConnectAck from that address and
		/// port arrives within the timeout. The remote fields are set only on success, and
		/// VerifyConnected later checks them.
		/// </summary>
		public bool Connect(string hostname, string ipAddress, int port, int timeout)
		{
			if (Server)
			{
				throw new Exception("Server sockets cannot connect.");
			}

			if (_AcceptSocket != null)
			{
				throw new Exception("Accepted server sockets cannot connect.");
			}

			VerifyBound();

			// The hostname goes out only for secure sockets, which matches the check in Accept.
			if (!VirtualAdapter.Send(new Packet()
			{
				Type = PacketType.Connect,
				ProtocolType = ProtocolType.Tcp,
				SourceIPAddress = LocalIPAddress,
				SourcePort = LocalPort,
				DestinationHostname = Secure ? hostname : null,
				DestinationIPAddress = ipAddress,
				DestinationPort = port,
			}))
			{
				return false;
			}

			var packet = VirtualAdapter.Receive(LocalPort, ipAddress, port, ProtocolType.Tcp, timeout, PacketType.ConnectAck);
			if (packet == null)
			{
				return false;
			}

			_RemoteHostname = hostname;
			_RemoteIPAddress = ipAddress;
			_RemotePort = port;
			return true;
		}

		public override void ConnectAsync(string hostname, string ipAddress, int port, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure)
		{
			ManagedThread.Dispatch(() =>
				{
					try
					{
						// A refused or timed-out connect is reported as a failure.
						if (Connect(hostname, ipAddress, port, timeout))
						{
							RaiseConnectSuccess(onSuccess);
						}
						else
						{
							RaiseConnectFailure(onFailure, new Exception("Could not connect."), false);
						}
					}
					catch (Exception ex)
					{
						RaiseConnectFailure(onFailure, ex, false);
					}
				});
		}

		/// <summary>
		/// Rejects a listening server socket and any socket that has no remote address.
		/// </summary>
		private void VerifyConnected()
		{
			if (Server && _AcceptSocket == null)
			{
				throw new Exception("Accepting server socket cannot be connected.");
			}

			if (_RemoteIPAddress == null)
			{
				throw new Exception("Socket is not connected.");
			}
		}

		/// <summary>
		/// Sends a copy of the payload as one Data packet and waits for the matching DataAck from
		/// the peer's address. Example: if no ack arrives within the timeout, the method returns
		/// false even though the Data packet was already sent.
		/// </summary>
		public bool Send(DataBuffer buffer, int timeout)
		{
			VerifyBound();
			VerifyConnected();

			if (!VirtualAdapter.Send(new Packet()
			{
				Type = PacketType.Data,
				ProtocolType = ProtocolType.Tcp,
				SourceIPAddress = LocalIPAddress,
				SourcePort = LocalPort,
				DestinationIPAddress = RemoteIPAddress,
				DestinationPort = RemotePort,
				Payload = buffer.Copy(),
			}))
			{
				return false;
			}

			var packet = VirtualAdapter.Receive(LocalPort, RemoteIPAddress, RemotePort, ProtocolType.Tcp, timeout, PacketType.DataAck);
			if (packet == null)
			{
				return false;
			}

			return true;
		}

		public override bool Send(DataBuffer buffer)
		{
			return Send(buffer, -1);
		}

		public override void SendAsync(DataBuffer buffer, int timeout, Action0 onSuccess, Action2<Exception, bool> onFailure)
		{
			// Keep before the dispatch and Free in finally hold the caller's buffer for the
			// background work and release it whatever the outcome.
			buffer.Keep();

			ManagedThread.Dispatch(() =>
				{
					try
					{
						if (Send(buffer, timeout))
						{
							RaiseSendSuccess(onSuccess);
						}
						else
						{
							RaiseSendFailure(onFailure, new Exception("Send failed."), false);
						}
					}
					catch (Exception ex)
					{
						RaiseSendFailure(onFailure, ex, false);
					}
					finally
					{
						buffer.Free();
					}
				});
		}

		public Packet Receive()
		{
			return Receive(-1);
		}

		/// <summary>
		/// Each Data packet from the peer is answered with a DataAck before it is returned, and
		/// that ack is what lets the sender's Send complete.
		/// </summary>
		public Packet Receive(int timeout)
		{
			VerifyBound();
			VerifyConnected();

			var packet = VirtualAdapter.Receive(LocalPort, RemoteIPAddress, RemotePort, ProtocolType.Tcp, timeout, PacketType.Data);

			if (packet != null)
			{
				VirtualAdapter.Send(new Packet()
					{
						Type = PacketType.DataAck,
						ProtocolType = ProtocolType.Tcp,
						SourceIPAddress = LocalIPAddress,
						SourcePort = LocalPort,
						DestinationIPAddress = RemoteIPAddress,
						DestinationPort = RemotePort,
					});
			}

			return packet;
		}

		/// <summary>
		/// Reports through the OnReceiveSuccess and OnReceiveFailure handlers set on the socket. A
		/// null packet counts as closed if Close has run, and otherwise as a timeout with timedOut
		/// set to true.
		/// </summary>
		public override void ReceiveAsync(int timeout)
		{
			ManagedThread.Dispatch(() =>
				{
					try
					{
						var packet = Receive(timeout);
						if (packet == null)
						{
							if (_IsClosed)
							{
								RaiseReceiveFailure(OnReceiveFailure, new Exception("Socket closed."), false);
							}
							else
							{
								RaiseReceiveFailure(OnReceiveFailure, new Exception("Receive timed out."), true);
							}
						}
						else
						{
							RaiseReceiveSuccess(OnReceiveSuccess, packet.Payload);
						}
					}
					catch (Exception ex)
					{
						RaiseReceiveFailure(OnReceiveFailure, ex, false);
					}
				});
		}

		/// <summary>
		/// Only the socket that owns the bound port unbinds it; accepted sockets just mark
		/// themselves closed.
		/// </summary>
		public override void Close()
		{
			if (_AcceptSocket == null)
			{
				VirtualAdapter.Unbind(ProtocolType.Tcp, _LocalPort);
			}
			_IsClosed = true;
		}

		public override string ToString()
		{
			if (!String.IsNullOrEmpty(RemoteIPAddress))
			{
				return String.Format("{0}:{1} -> {2}:{3}", LocalIPAddress, LocalPort.ToString(), RemoteIPAddress, RemotePort.ToString());
			}
			return String.Format("{0}:{1}", LocalIPAddress, LocalPort.ToString());
		}
	}
}
