/*
 * Wraps one StreamSocket to a TURN client and runs a receive loop on it that re-arms itself.
 * StartListening starts the loop once, and each success or failure callback from the socket issues
 * the next ReceiveAsync unless the socket is closed; in that case OnClose is raised instead.
 * Received chunks are appended to one circular buffer that persists across receives and is handed,
 * under a lock, to the onReceive callback, so data split across receives stays together.
 */
using System;

namespace VALMEBEX.IceLink.Turn
{
	internal class TcpConnection : Dynamic
	{
		private Action2<TcpConnection, CircularDataBuffer> OnReceive;
		private bool Listening;
		private bool RaisedClose;

		public string Id { get; private set; }

		public StreamSocket Socket { get; private set; }

		public TransportAddress ClientAddress { get; private set; }

		public ServerAddress ServerAddress { get; private set; }

		public Action1<TcpConnection> OnClose { get; set; }

		private object ListeningLock = new object();
		private CircularDataBuffer _ReceiveBuffer = CircularDataBuffer.Create(2048);
		private object _Lock = new object();
		private object CloseLock = new object();

		public TcpConnection(StreamSocket socket, Action2<TcpConnection, CircularDataBuffer> onReceive)
		{
			Socket = socket;
			// The handlers are set on the socket itself, so ReceiveAsync needs no per-call
			// callbacks.
			Socket.OnReceiveSuccess = ProcessReceiveSuccess;
			Socket.OnReceiveFailure = ProcessReceiveFailure;
			OnReceive = onReceive;

			ClientAddress = new TransportAddress(socket.RemoteIPAddress, socket.RemotePort);
			ServerAddress = new ServerAddress(socket.LocalIPAddress, socket.LocalPort, socket.PublicIPAddress);
			// Id joins the client and server address strings with '|'.
			Id = ClientAddress + "|" + ServerAddress;
		}

		public void StartListening()
		{
			lock (ListeningLock)
			{
				if (Listening)
				{
					return;
				}
				Listening = true;
			}

			DoReceive();
		}

		public bool IsClosed
		{
			get
			{
				return Socket.IsClosed;
			}
		}

		private void DoReceive()
		{
			if (IsClosed)
			{
				RaiseClose();
				return;
			}

			Receive();
		}

		internal void ProcessReceiveSuccess(DataBuffer buffer)
		{
			// Exceptions from ProcessBuffer are swallowed so that one bad chunk does not end the
			// loop.
			try
			{
				ProcessBuffer(buffer);
			}
			catch (Exception)
			{
				// listen anyway?
			}

			if (IsClosed) // shutdown socket thread
			{
				RaiseClose();
				return;
			}

			DoReceive();
		}

		/// <summary>
		/// Failures, timeouts included, only re-arm the receive unless the socket is closed.
		/// </summary>
		internal void ProcessReceiveFailure(Exception exception, bool timedOut)
		{
			if (IsClosed) // shutdown socket thread
			{
				RaiseClose();
				return;
			}

			DoReceive();
		}
		
		private void Receive()
		{
			try
			{
				Socket.ReceiveAsync(0);
			}
			catch (Exception ex)
			{
				if (Log.IsDebugEnabled)
				{
					Log.Debug(String.Format("Could not receive on server TCP socket. {0}", ex.Message));
				}

				Socket.Close();

				RaiseClose();
			}
		}

		private void ProcessBuffer(DataBuffer buffer)
		{
			lock (_Lock)
			{
				// write buffer to local buffer
				_ReceiveBuffer.AppendDataBuffer(buffer);

				OnReceive(this, _ReceiveBuffer);
			}

			// close if closed
			if (IsClosed)
			{
				RaiseClose();
			}
		}

		/// <summary>
		/// Close can be detected on several paths, so CloseLock and the RaisedClose flag make
		/// OnClose fire at most once. The handler is read into a local and called outside the lock.
		/// </summary>
		private bool RaiseClose()
		{
			lock (CloseLock)
			{
				if (RaisedClose)
				{
					return false;
				}
				RaisedClose = true;
			}

			var onClose = OnClose;
			if (onClose != null)
			{
				onClose(this);
			}
			return true;
		}

		public void Close()
		{
			Socket.Close();
			RaiseClose();
		}
	}
}
