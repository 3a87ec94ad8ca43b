/*
 * Wraps one UDP datagram socket, IPv4 or IPv6, offering a blocking Send plus asynchronous send and
 * receive whose outcomes are reported through handlers carried in per-call argument objects. The
 * constructor creates the socket and tries descending buffer sizes; callers then Bind and send or
 * receive. Each asynchronous operation that gets started ends in its callback by raising success
 * or failure, then complete, each with a fresh event-args object. A lock-guarded closed flag, set
 * once by Close, makes later sends do nothing and pending callbacks report failure. Every receive
 * lands in one shared buffer and is copied out before handlers see it.
 */
namespace VALMEBEX
{
	using System;
	using System.Net;
	using System.Net.Sockets;
	using System.Runtime.InteropServices;
	
	[ComVisible(true)]
	public class UdpSocket
	{
		/// <summary>
		/// Guards _IsClosed so Close and IsClosed see one consistent value and the flag flips only
		/// once.
		/// </summary>
		private object _IsClosedLock = new object();
		private bool _IsClosed;

		public bool IsClosed
		{
			get
			{
				lock (_IsClosedLock)
					return _IsClosed;
			}
		}
		
		public int MaxQueuedPackets
		{
			get;
			set;
		}
		
		private bool _IPv6;
		
		public bool IPv6
		{
			get { return _IPv6; }
		}

		/// <summary>
		/// Members copy this field into a local and null-check it before use.
		/// </summary>
		private Socket Socket;
		
		private int _LocalPort;
		
		/// <summary>
		/// Caches the last port read successfully; while unbound LocalEndPoint is null and the cast
		/// result throws, and after Close reading it throws, so both cases return the cached value,
		/// 0 if none was ever read.
		/// </summary>
		public int LocalPort
		{
			get
			{
				try
				{
					var socket = Socket;
					if (socket != null)
						_LocalPort = ((IPEndPoint) socket.LocalEndPoint).Port;
				}
				catch (Exception) { }
				return _LocalPort;
			}
		}
		
		private string _LocalIPAddress;
		
		public string LocalIPAddress
		{
			get
			{
				try
				{
					var socket = Socket;
					if (socket != null)
						_LocalIPAddress = ((IPEndPoint) socket.LocalEndPoint).Address.ToString();
				}
				catch (Exception) { }
				return _LocalIPAddress;
			}
		}
		
		/// <summary>
		/// One 65536-byte buffer shared by every receive on this socket.
		/// </summary>
		private byte[] ReceiveBuffer;
		
		public UdpSocket(bool ipv6)
		{
			_IPv6 = ipv6;
			Socket = new Socket(IPv6 ? AddressFamily.InterNetworkV6 : AddressFamily.InterNetwork, SocketType.Dgram, ProtocolType.Udp);

			ReceiveBuffer = new byte[65536];

			MaxQueuedPackets = -1;
			
			try
			{
				// Any exception from this control call is swallowed, so construction goes on
				// either way.
				Socket.IOControl(-1744830452, new byte[]{ 0 }, new byte[]{ 0 });
			}
			catch
			{ }
			
			// Tries 65536, then 32768, 16384 and 8192, stopping at the first size the socket
			// accepts because && short-circuits; e.g. if 65536 is rejected and 32768 accepted, the
			// last two are never tried. The logged value is what the socket reports back, which
			// may differ from the request.
			if (!this.SetReceiveBufferSize(65536) && !this.SetReceiveBufferSize(32768) && !this.SetReceiveBufferSize(16384) && !this.SetReceiveBufferSize(8192))
				Log.Debug("Could not set socket receive buffer size.");
			Log.Debug(String.Format("Socket receive buffer size is {0}.", this.Socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer)));
			
			// Same descending fallback for the send buffer.
			if (!this.SetSendBufferSize(65536) && !this.SetSendBufferSize(32768) && !this.SetSendBufferSize(16384) && !this.SetSendBufferSize(8192))
				Log.Debug("Could not set socket send buffer size.");
			Log.Debug(String.Format("Socket send buffer size is {0}.", this.Socket.GetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer)));
		}
		
		/// <summary>
		/// Returns true when SetSocketOption does not throw; a null socket or any exception yields
		/// false and a debug log, never an exception.
		/// </summary>
		private bool SetReceiveBufferSize(int size)
		{
			try
			{
				var socket = this.Socket;
				if (socket != null)
				{
					socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.ReceiveBuffer, size);
					return true;
				}
				else
				{
					Log.Debug(String.Format("Could not set socket receive buffer size to {0}.", size));
					return false;
				}
			}
			catch
			{
				Log.Debug(String.Format("Could not set socket receive buffer size to {0}.", size));
				return false;
			}
		}
		
		private bool SetSendBufferSize(int size)
		{
			try
			{
				var socket = this.Socket;
				if (socket != null)
				{
					socket.SetSocketOption(SocketOptionLevel.Socket, SocketOptionName.SendBuffer, size);
					return true;
				}
				else
				{
					Log.Debug(String.Format("Could not set socket send buffer size to {0}.", size));
					return false;
				}
			}
			catch
			{
				Log.Debug(String.Format("Could not set socket send buffer size to {0}.", size));
				return false;
			}
		}
		
		/// <summary>
		/// Error 10048 becomes addressInUse = true instead of an exception, so callers can try
		/// another port; any other SocketException propagates, and a null socket leaves it false
		/// without binding.
		/// </summary>
		public void Bind(string ipAddress, int port, out bool addressInUse)
		{
			addressInUse = false;
			try
			{
				var socket = this.Socket;
				if (socket != null)
					socket.Bind(new IPEndPoint(IPAddress.Parse(ipAddress), port));
			}
			catch(SocketException ex)
			{
				if (ex.ErrorCode != 10048)
					throw ex;
				// Address is already in use.
				addressInUse = true;
			}
		}
		
		/// <summary>
		/// Returns 0 without throwing when the socket is null or closed, or when the OS reports
		/// WouldBlock or NoBufferSpaceAvailable; other SocketExceptions, and a FormatException from
		/// parsing a malformed ipAddress, reach the caller.
		/// </summary>
		public int Send(byte[] buffer, string ipAddress, int port)
		{
			try
			{
				var socket = this.Socket;
				int bytesSent = 0;		
				if (socket != null && !this.IsClosed)
					bytesSent = socket.SendTo(buffer, new IPEndPoint(IPAddress.Parse(ipAddress), port));
				return bytesSent;
			}
			catch (SocketException exc)
			{
				if (exc.SocketErrorCode == SocketError.WouldBlock || exc.SocketErrorCode == SocketError.NoBufferSpaceAvailable)
					return 0;
				else
					throw;
			}
		}
		
		/// <summary>
		/// Returns at once and results arrive in SendAsyncCallback; when the socket is null or
		/// closed no send starts and no handler of sendArgs is ever invoked.
		/// </summary>
		public void SendAsync(UdpSendArgs sendArgs)
		{
			var socket = this.Socket;
			if (socket != null && !this.IsClosed)
				// Begin to send.
				socket.BeginSendTo(sendArgs.Buffer, 0, sendArgs.Buffer.Length, SocketFlags.None, new IPEndPoint(IPAddress.Parse(sendArgs.IPAddress), sendArgs.Port), SendAsyncCallback, sendArgs);
		}
		
		/// <summary>
		/// Every path raises exactly one of failure or success and then complete, so OnComplete
		/// always follows the outcome.
		/// </summary>
		private void SendAsyncCallback(IAsyncResult result)
		{
			var sendArgs = (UdpSendArgs) result.AsyncState;
			var socket = Socket;
			if (socket == null || _IsClosed)
			{
				RaiseSendFailure(sendArgs, new Exception("Could not send. Socket is closed."));
				RaiseSendComplete(sendArgs);
				return;
			}
			
			try
			{
				// Complete the send operation.
				int numberOfBytesSent = socket.EndSendTo(result);
				// The byte count from EndSendTo is not compared with the buffer length; any return
				// without an exception counts as success.
				RaiseSendSuccess(sendArgs);
				RaiseSendComplete(sendArgs);
			}
			catch (Exception ex)
			{
				RaiseSendFailure(sendArgs, new Exception(String.Format("Could not send. {0}", ex.Message), ex));
				RaiseSendComplete(sendArgs);
			}
		}
		
		/// <summary>
		/// Always returns false with all three out values null; outcomes arrive only through the
		/// handlers in receiveArgs.
		/// </summary>
		public bool ReceiveAsync(UdpReceiveArgs receiveArgs, out UdpReceiveSuccessArgs receiveSuccessArgs, out UdpReceiveFailureArgs receiveFailureArgs, out UdpReceiveCompleteArgs receiveCompleteArgs)
		{
			return ReceiveAsync(1, receiveArgs, out receiveSuccessArgs, out receiveFailureArgs, out receiveCompleteArgs);
		}
		
		/// <summary>
		/// count numbers the attempts for the reset retry below.
		/// </summary>
		private bool ReceiveAsync(int count, UdpReceiveArgs receiveArgs, out UdpReceiveSuccessArgs receiveSuccessArgs, out UdpReceiveFailureArgs receiveFailureArgs, out UdpReceiveCompleteArgs receiveCompleteArgs)
		{
			try
			{
				var socket = Socket;
				if (socket != null && !this.IsClosed)
				{
					// Begin to receive.
					EndPoint remoteEndPoint = (socket.AddressFamily == AddressFamily.InterNetwork ? (EndPoint)new IPEndPoint(IPAddress.Any, 0) : (EndPoint)new IPEndPoint(IPAddress.IPv6Any, 0));
					socket.BeginReceiveFrom(this.ReceiveBuffer, 0, this.ReceiveBuffer.Length, SocketFlags.None, ref remoteEndPoint, ReceiveAsyncCallback, receiveArgs);
				}

				receiveSuccessArgs = null;
				receiveFailureArgs = null;
				receiveCompleteArgs = null;

				return false;
			}
			catch (SocketException exc)
			{
				// Reset errors retry by recursion: count starts at 1 and the exception is rethrown
				// once count exceeds 10, so the eleventh failing attempt propagates.
				if (exc.SocketErrorCode == SocketError.ConnectionReset || exc.SocketErrorCode == SocketError.NetworkReset)
				{
					if (count > 10)
						throw;
					else
						return ReceiveAsync(count + 1, receiveArgs, out receiveSuccessArgs, out receiveFailureArgs, out receiveCompleteArgs);
				}
				else
					throw;
			}
		}
		
		private void ReceiveAsyncCallback(IAsyncResult result)
		{
			var receiveArgs = (UdpReceiveArgs) result.AsyncState;
			// A receive finishing after Close reports failure and then complete without touching
			// the socket.
			if (this._IsClosed)
			{
				RaiseReceiveFailure(receiveArgs, new Exception("Could not receive. Socket is closed."));
				RaiseReceiveComplete(receiveArgs);
				return;
			}

			try
			{	
				// Complete the receive operation.
				EndPoint remoteEndPoint = (Socket.AddressFamily == AddressFamily.InterNetwork ? (EndPoint)new IPEndPoint(IPAddress.Any, 0) : (EndPoint)new IPEndPoint(IPAddress.IPv6Any, 0));
				var socket = Socket;
				if (socket != null && !this.IsClosed)
				{
					int bytesReceived = socket.EndReceiveFrom(result, ref remoteEndPoint);
					// Copies exactly bytesReceived bytes out of the shared buffer, so a 512-byte
					// datagram yields a 512-byte array that a later receive cannot overwrite.
					var buffer = new byte[bytesReceived];
					Buffer.BlockCopy(ReceiveBuffer, 0, buffer, 0, bytesReceived);
					var endPoint = (IPEndPoint) remoteEndPoint;
					RaiseReceiveSuccess(receiveArgs, buffer, endPoint.Address.ToString(), endPoint.Port);
					RaiseReceiveComplete(receiveArgs);
				}
				else
				{
					RaiseReceiveFailure(receiveArgs, new Exception(String.Format(@"Could not receive. Socket closed.")));
					RaiseReceiveComplete(receiveArgs);
				}
			}
			catch (Exception ex)
			{
				RaiseReceiveFailure(receiveArgs, new Exception(String.Format("Could not receive. {0}", ex.Message), ex));
				RaiseReceiveComplete(receiveArgs);
			}
		}
		
		/// <summary>
		/// Only the first caller sets the flag under the lock and closes the socket; later calls
		/// return at once. Receive and send callbacks that run afterwards see the flag and report
		/// failure.
		/// </summary>
		public void Close()
		{
			lock (_IsClosedLock)
			{
				if (_IsClosed)
					return;
				_IsClosed = true;
			}
			var socket = Socket;
			if (socket != null)
				socket.Close();
		}
		
		/// <summary>
		/// Each Raise helper builds a new event-args object carrying the caller's DynamicProperties
		/// and State plus this socket, and does nothing when the matching handler is null.
		/// </summary>
		private void RaiseSendSuccess(UdpSendArgs sendArgs)
		{
			if (sendArgs.OnSuccess != null)
				sendArgs.OnSuccess(new UdpSendSuccessArgs()
				{
					DynamicProperties = sendArgs.DynamicProperties,
					Socket = this,
					Buffer = sendArgs.Buffer,
					IPAddress = sendArgs.IPAddress,
					Port = sendArgs.Port,
					State = sendArgs.State
				});
		}
		
		private void RaiseSendFailure(UdpSendArgs sendArgs, Exception exception)
		{
			if (sendArgs.OnFailure != null)
				sendArgs.OnFailure(new UdpSendFailureArgs()
				{
					DynamicProperties = sendArgs.DynamicProperties,
					Socket = this,
					Buffer = sendArgs.Buffer,
					IPAddress = sendArgs.IPAddress,
					Port = sendArgs.Port,
					State = sendArgs.State,
					Exception = exception
				});
		}
		
		private void RaiseSendComplete(UdpSendArgs sendArgs)
		{
			if (sendArgs.OnComplete != null)
				sendArgs.OnComplete(new UdpSendCompleteArgs()
				{
					DynamicProperties = sendArgs.DynamicProperties,
					Socket = this,
					Buffer = sendArgs.Buffer,
					IPAddress = sendArgs.IPAddress,
					Port = sendArgs.Port,
					State = sendArgs.State
				});
		}
		
		/// <summary>
		/// Carries the copied datagram and the sender's address string and port.
		/// </summary>
		private void RaiseReceiveSuccess(UdpReceiveArgs receiveArgs, byte[] buffer, string remoteIPAddress, int remotePort)
		{
			if (receiveArgs.OnSuccess != null)
				receiveArgs.OnSuccess(new UdpReceiveSuccessArgs()
				{
					DynamicProperties = receiveArgs.DynamicProperties,
					Socket = this,
					State = receiveArgs.State,
					Buffer = buffer,
					RemoteIPAddress = remoteIPAddress,
					RemotePort = remotePort
				});
		}
		
		private void RaiseReceiveFailure(UdpReceiveArgs receiveArgs, Exception exception)
		{
			if (receiveArgs.OnFailure != null)
				receiveArgs.OnFailure(new UdpReceiveFailureArgs()
				{
					DynamicProperties = receiveArgs.DynamicProperties,
					Socket = this,
					State = receiveArgs.State,
					Exception = exception
				});
		}
	
		private void RaiseReceiveComplete(UdpReceiveArgs receiveArgs)
		{
			if (receiveArgs.OnComplete != null)
				receiveArgs.OnComplete(new UdpReceiveCompleteArgs()
				{
					DynamicProperties = receiveArgs.DynamicProperties,
					Socket = this,
					State = receiveArgs.State
				});
		}
	}
}
