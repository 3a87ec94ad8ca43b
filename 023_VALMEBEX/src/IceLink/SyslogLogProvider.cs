namespace VALMEBEX.IceLink
{
	/// <summary>
	/// Defines a log provider that writes messages to syslog.
	/// </summary>
	[System.Runtime.InteropServices.ComVisible(true)]
	public class SyslogLogProvider : LogProvider
	{
		private string _Host;
		private string _IPAddress;
		private int _Facility;
		private string _processName;
		private int _processId;
		private UdpSocket _Socket;
		private volatile bool _Failed;
		/// <summary>
		/// Creates a new syslog provider. The minimum log level is info.
		/// </summary>
		/// <param name="host">The host of the syslog server.</param>
		public SyslogLogProvider(string host)
			: this(host, LogLevel.Info)
		{
		}
		private object _SocketLock = new object();
		/// <summary>
		/// Creates a new syslog provider.
		/// </summary>
		/// <param name="host">The host of the syslog server.</param>
		/// <param name="level">The minimum log level.</param>
		public SyslogLogProvider(string host, LogLevel level)
		{
			Level = level;
			_Host = host;
			_Facility = 3; // (System)
			using (var process = System.Diagnostics.Process.GetCurrentProcess())
			{
				_processName = process.ProcessName;
				_processId = process.Id;
			}
		}
		/// <summary>
		/// Performs the logging of the given log event. Like a delegate, this method 
		/// is called when an event is to be logged.
		/// </summary>
		/// <param name="logEvent">The log event.</param>
		protected override void DoLog(LogEvent logEvent)
		{
			try
			{
				// Create socket.
				if (_Socket == null)
				{
					// Ignore if previously failed.
					if (_Failed)
					{
						return;
					}

					// Lock.
					lock (_SocketLock)
					{
						// Check again (maybe it was created in between locks).
						if (_Socket == null)
						{
							// Resolve the hostname.
							var ipAddresses = Dns.Resolve(_Host).WaitForResult();

							// Use the first address.
							_IPAddress = ipAddresses[0];
							if (_log.IsDebugEnabled)
							{
								_log.Debug(string.Format("Syslog hostname {0} resolved to {1}.", _Host, string.Join(", ", ipAddresses)));

								if (ipAddresses.Length > 1)
								{
									_log.Debug(string.Format("Syslog is using IP address {0}.", _IPAddress));
								}
							}

							// Create the socket.
							_Socket = new UdpSocket(TransportAddress.IsIPv6(_IPAddress));
						}
					}
				}

				// Convert the date to universal time.
				var udt = logEvent.Timestamp.ToUniversalTime();

				// Get severity.
				int severity = GetSeverity(logEvent.Level);

				// Build header.
				int pri = _Facility * 8 + severity;
				var headerFormat = "<{0}>1 {1} {2} {3} {4} {5} - ";
				var headerText = string.Format(headerFormat, pri, udt.ToString("O"), System.Environment.MachineName, _processName, _processId, logEvent.Tag);
				var headerByteCount = System.Text.Encoding.UTF8.GetByteCount(headerText);

				// Ensure header is small enough.
				if (3 + headerByteCount > 1024)
				{
					// Fall back to a placeholder header.
					headerText = "No header.";
					headerByteCount = System.Text.Encoding.UTF8.GetByteCount(headerText);
				}

				// Get body.
				string body;
				if (logEvent.Exception == null)
				{
					body = logEvent.Message;
				}
				else
				{
					body = string.Format("{0}\n{1}\n{2}", logEvent.Message, logEvent.Exception.Message, logEvent.Exception.StackTrace);
				}
				var bodyByteCount = System.Text.Encoding.UTF8.GetByteCount(body);

				// Get final send size.
				var sendByteCount = MathAssistant.Min(1024, 3 + headerByteCount + bodyByteCount);

				// If not all of it will fit, cut the body.
				bool cut = sendByteCount < 3 + headerByteCount + bodyByteCount;
				var bodyCharCountToSend = body.Length;
				var bodyByteCountToSend = MathAssistant.Min(1024 - 3 - headerByteCount, bodyByteCount);
				if (cut)
				{
					// Decrement the body size until it fits within the byte count.
					var validStringFound = false;
					// Shrinks the byte count until it no longer ends inside a multi-byte
					// character. For example, if byte 1000 falls in the middle of a 3-byte
					// character, the loop steps back to the end of the previous character.
					while (!validStringFound && bodyByteCountToSend > 0)
					{
						try
						{
							bodyCharCountToSend = new System.Text.UTF8Encoding(false, true).GetCharCount(System.Text.Encoding.UTF8.GetBytes(body), 0, bodyByteCountToSend);
							validStringFound = true;
						}
						catch (System.Exception)
						{
							bodyByteCountToSend--;
						}
					}
				}
				if (bodyByteCountToSend <= 0)
				{
					bodyCharCountToSend = 0;
				}

				// Adjust final send size if cutting is required.
				if (bodyCharCountToSend < body.Length)
				{
					sendByteCount = 3 + headerByteCount + bodyByteCountToSend;
				}

				// Create buffer.
				DataBuffer data = null;
				try
				{
					// Take a buffer.
					data = DataBufferPool.Instance.Take(sendByteCount);

					// Copy data to buffer.
					System.Text.Encoding.UTF8.GetBytes(headerText, 0, headerText.Length, data.Data, data.Index);
					// The BOM goes right after the header, marking the message body as UTF-8.
					data.WriteBytes(System.Text.Encoding.UTF8.GetPreamble(), headerByteCount);
					System.Text.Encoding.UTF8.GetBytes(body, 0, bodyCharCountToSend, data.Data, data.Index + headerByteCount + 3);

					// Send.
					_Socket.Send(data, _IPAddress, 514);
				}
				finally
				{
					// Free buffer.
					data.Free();
				}
			}
			catch (System.Exception ex)
			{
				_log.Error("Could not process log item.", ex);
				_Failed = true;
			}
		}
		/// <summary>
		/// Maps levels to syslog severities, where a lower number is more severe. Verbose shares
		/// Debug's 7, and None throws.
		/// </summary>
		private int GetSeverity(LogLevel level)
		{
			switch (level)
			{
				case LogLevel.Fatal:
					{
						return 0; // Emergency
					}
				case LogLevel.Error:
					{
						return 3; // Error
					}
				case LogLevel.Warn:
					{
						return 4; // Warning
					}
				case LogLevel.Info:
					{
						return 6; // Informational
					}
				case LogLevel.Debug:
					{
						return 7; // Debug
					}
				case LogLevel.Verbose:
					{
						return 7; // Debug
					}
				default:
					{
						throw new System.Exception("Invalid log level");
					}
			}
		}
		private static ILog _log = VALMEBEX.IceLink.Log.GetLogger(typeof(SyslogLogProvider));
	}
}
