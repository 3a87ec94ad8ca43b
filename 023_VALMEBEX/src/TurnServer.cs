/*
 * Relays UDP traffic for clients on top of the STUN server. ProcessBuffer and Process send
 * allocate, refresh, create-permission and channel-bind requests, send indications and
 * channel-data frames to handlers. Each handler checks the nonce, authenticates through the
 * constructor's callback, then reads or changes allocations kept in two dictionaries under
 * AllocationsLock, one keyed by client address and one by relay port. Each allocation owns a bound
 * UDP socket, and data reaching that socket returns through OnPacketDataReceived as channel data
 * or a data indication. Even-port reservations hold a second socket for 30 seconds in their own
 * dictionary and lock, and Stop closes reservations first, then allocations.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using VALMEBEX.IceLink.Stun;
using VALMEBEX.IceLink.Stun.Turn;
using VALMEBEX.IceLink.Turn;

namespace VALMEBEX
{
	namespace IceLink
	{
		/// <summary>
		/// Represents a TURN server.
		/// </summary>
		[System.Runtime.InteropServices.ComVisible(true)]
		public class TurnServer : StunServer
		{
			#region Server

			/// <summary>
			/// The callback used to validate users.
			/// </summary>
			private Function1<TurnAuthArgs, TurnAuthResult> AuthCallback;

			/// <summary>
			/// Gets the nonce used for authentication.
			/// </summary>
			/// <value>
			/// The nonce.
			/// </value>
			public string Nonce
			{
				// Replaced by ProcessNonce when Start succeeds and again on each nonce timer tick;
				// CheckNonce compares requests against it only when StaleNonceSecurity is on.
				get;
				private set;
			}

			/// <summary>
			/// Holds the timer most recently created by ProcessNonce; Stop calls Stop on this
			/// instance only, since every rotation creates a new timer in its place.
			/// </summary>
			private TimeoutTimer NonceTimer;
			private const int SecondsPerMinute = 60; //number of seconds in a minute
			/// <summary>
			/// Next candidate relay port; zero means nothing has been allocated yet, and
			/// TryAllocateUdpSocket then seeds it from AllocationPortMin. It only moves upward and
			/// wraps back to the minimum once it passes AllocationPortMax.
			/// </summary>
			private int NextUdpPort;

			/// <summary>
			/// Gets or sets the realm.
			/// </summary>
			/// <value>
			/// The realm.
			/// </value>
			public string Realm
			{
				// Set to a random 16-character string by the constructor unless replaced;
				// CreateExceptionResponse adds it to 401 and 438 responses so the client can build
				// its long-term credentials.
				get;
				set;
			}

			/// <summary>
			/// Gets the log prefix.
			/// </summary>
			/// <value>
			/// The log prefix.
			/// </value>
			protected override string Label
			{
				get
				{
					return "TURN";
				}
			}

			/// <summary>
			/// Inclusive lower end of the relay port range; the default 49152 is the start of the
			/// dynamic port range.
			/// </summary>
			private int _AllocationPortMin = 49152;
			/// <summary>
			/// Gets or sets the minimum allocation port.
			/// </summary>
			/// <value>
			/// A number that represents the minimum allocation port.
			/// </value>
			/// <exception cref="System.Exception">Value must be greater than 0 and less than 65,535.</exception>
			public int AllocationPortMin
			{
				get
				{
					return this._AllocationPortMin;
				}
				set
				{
					// Rejects 0, negatives and anything from 65535 upward, e.g. 70000 throws;
					// whether the minimum is no greater than the maximum is only checked when
					// Start runs, because the two can be set in either order.
					if (value <= 0 || value >= 65535)
					{
						throw new Exception("Value must be greater than 0 and less than 65,535.");
					}
					this._AllocationPortMin = value;
				}
			}

			/// <summary>
			/// Inclusive upper end of the range: AllocateUdpSocket counts its attempts as max - min
			/// + 1.
			/// </summary>
			private int _AllocationPortMax = 65535;
			/// <summary>
			/// Gets or sets the maximum allocation port.
			/// </summary>
			/// <value>
			/// A number that represents the maximum allocation port.
			/// </value>
			/// <exception cref="System.Exception">Value must be greater than 0 and less than 65,535.</exception>
			public int AllocationPortMax
			{
				get
				{
					return this._AllocationPortMax;
				}
				set
				{
					// Same bounds as AllocationPortMin; the ordering between the two is checked by
					// Start.
					if (value <= 0 || value >= 65535)
					{
						throw new Exception("Value must be greater than 0 and less than 65,535.");
					}
					this._AllocationPortMax = value;
				}
			}

			/// <summary>
			/// Gets the number of socket allocations.
			/// </summary>
			/// <value>
			/// A number that represents the number of socket allocations.
			/// </value>
			public int AllocationCount
			{
				get
				{
					// Counted from the client-address map under the allocation lock; an expired
					// allocation is still counted until a lookup or its own expiry callback
					// removes it.
					lock (this.AllocationsLock)
					{
						return this.AllocationsByClientAddress.Count;
					}
				}
			}

			/// <summary>
			/// Seconds granted to a new allocation when the request carries no LIFETIME or when
			/// ForceDefaultAllocateLifetime is set.
			/// </summary>
			private long _DefaultAllocateLifetime = 600; //(10 minutes in seconds) allocation expiration time (in seconds)
			/// <summary>
			/// Gets or sets the default allocate lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the default allocate lifetime.
			/// </value>
			public long DefaultAllocateLifetime
			{
				get
				{
					return this._DefaultAllocateLifetime;
				}
				set
				{
					// Clamps into [MinAllocateLifetime, MaxAllocateLifetime]: with the defaults
					// 600 and 3600, setting 30 stores 600 and setting 7200 stores 3600. Lowering
					// MaxAllocateLifetime afterwards does not re-clamp a value already stored
					// here.
					this._DefaultAllocateLifetime = MathAssistant.Min(this.MaxAllocateLifetime, MathAssistant.Max(this.MinAllocateLifetime, value));
				}
			}

			/// <summary>
			/// Gets or sets whether the default allocate lifetime is enforced.
			/// </summary>
			/// <value>
			/// A boolean value that represents whether the default allocate lifetime is enforced.
			/// </value>
			public bool ForceDefaultAllocateLifetime
			{
				// When true, ProcessAllocateRequest ignores the client's LIFETIME and uses
				// DefaultAllocateLifetime unchanged.
				get;
				set;
			}

			/// <summary>
			/// Gets the minimum allocate lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the minimum allocate lifetime.
			/// </value>
			public long MinAllocateLifetime
			{
				get
				{
					// Fixed floor in seconds; both the clamp in ProcessAllocateRequest and the
					// MaxAllocateLifetime setter use it.
					return 600; //10 minutes in seconds
				}
			}

			private long _MaxAllocateLifetime = 3600; //1 hour in seconds
			/// <summary>
			/// Gets or sets the maximum allocate lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the maximum allocate lifetime.
			/// </value>
			public long MaxAllocateLifetime
			{
				get
				{
					return this._MaxAllocateLifetime;
				}
				set
				{
					// Never stored below MinAllocateLifetime: setting 300 stores 600, setting 7200
					// stores 7200.
					this._MaxAllocateLifetime = MathAssistant.Max(this.MinAllocateLifetime, value);
				}
			}

			/// <summary>
			/// Seconds added by a refresh that carries no LIFETIME, or by any refresh when
			/// ForceDefaultRefreshLifetime is set.
			/// </summary>
			private long _DefaultRefreshLifetime = 600; //(10 minutes in seconds) allocation expiration time (in seconds)
			/// <summary>
			/// Gets or sets the default refresh lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the default refresh lifetime.
			/// </value>
			public long DefaultRefreshLifetime
			{
				get
				{
					return this._DefaultRefreshLifetime;
				}
				set
				{
					// Clamps into [MinRefreshLifetime, MaxRefreshLifetime]: with defaults 600 and
					// 3600, setting 100 stores 600 and setting 5000 stores 3600.
					this._DefaultRefreshLifetime = MathAssistant.Min(this.MaxRefreshLifetime, MathAssistant.Max(this.MinRefreshLifetime, value));
				}
			}

			/// <summary>
			/// Gets or sets whether the default refresh lifetime is enforced.
			/// </summary>
			/// <value>
			/// A boolean value that represents whether the default refresh lifetime is enforced.
			/// </value>
			public bool ForceDefaultRefreshLifetime
			{
				// When true, ProcessRefreshRequest ignores the client's LIFETIME (other than 0,
				// which still deletes) and uses DefaultRefreshLifetime.
				get;
				set;
			}

			/// <summary>
			/// Gets the minimum refresh lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the minimum refresh lifetime.
			/// </value>
			public long MinRefreshLifetime
			{
				get
				{
					// Fixed floor in seconds for both the refresh clamp and the MaxRefreshLifetime
					// setter.
					return 600; //10 minutes in seconds
				}
			}

			private long _MaxRefreshLifetime = 3600; //1 hour in seconds
			/// <summary>
			/// Gets or sets the maximum refresh lifetime.
			/// </summary>
			/// <value>
			/// A number that represents the maximum refresh lifetime.
			/// </value>
			public long MaxRefreshLifetime
			{
				get
				{
					return this._MaxRefreshLifetime;
				}
				set
				{
					// Never stored below MinRefreshLifetime: setting 60 stores 600.
					this._MaxRefreshLifetime = MathAssistant.Max(this.MinRefreshLifetime, value);
				}
			}

			/// <summary>
			/// Gets or sets whether to enforce authentication for every request.
			/// </summary>
			/// <value>
			/// A boolean value that represents whether to enforce authentication for every request.
			/// </value>
			public bool StaleNonceSecurity
			{
				// When false (the bool default), CheckNonce accepts every request without reading
				// its NONCE; when true, a missing nonce gets 401 and a mismatched one 438. It also
				// gates the nonce log line in ProcessNonce.
				get;
				set;
			}

			/// <summary>
			/// Keeps only the top two bits of the first byte; ProcessBuffer reads 00 there as a
			/// STUN message and 01 as a channel-data frame.
			/// </summary>
			private byte RequestBitmask = BitAssistant.CastByte((1 << 7) | (1 << 6));
			/// <summary>
			/// Relay port to allocation; TryGetAllocationByServerAddress uses it to spot a peer
			/// address that is itself one of this server's relays.
			/// </summary>
			private Dictionary<int, Allocation> AllocationsByLocalPort = new Dictionary<int, Allocation>();
			/// <summary>
			/// Keyed by the client's TransportAddress.ToString(), so there is at most one
			/// allocation per client address; both maps are changed together under AllocationsLock.
			/// </summary>
			private Dictionary<string, Allocation> AllocationsByClientAddress = new Dictionary<string, Allocation>();
			private object AllocationsLock = new object();
			private static object NextUdpPortLock = new object();
			/// <summary>
			/// Reserved second sockets from EVEN-PORT requests, keyed by the Base64 form of their
			/// 8-byte token; an entry leaves when an allocate claims its token, when its 30-second
			/// timer fires, or on Stop.
			/// </summary>
			private Dictionary<string, DatagramSocket> Reservations = new Dictionary<string, DatagramSocket>();
			private object ReservationsLock = new object();

			/// <summary>
			/// Initializes a turn server.
			/// </summary>
			/// <param name="authCallback">A callback used to validate users.</param>
			public TurnServer(Function1<TurnAuthArgs, TurnAuthResult> authCallback)
				: base()
			{
				License.CheckKey();

				// Random per instance unless set afterwards; clients learn it from 401 responses.
				this.Realm = GenerateRealm();

				this.AuthCallback = authCallback;
			}

			/// <summary>
			/// Starts the server.
			/// </summary>
			/// <param name="udpAddresses">The UDP addresses to bind to.</param>
			/// <param name="tcpAddresses">The TCP addresses to bind to.</param>
			/// <param name="tlsAddresses">The TLS addresses to bind to.</param>
			/// <returns>A boolean value that represents whether the server was started successfully.</returns>
			/// <exception cref="System.Exception">AllocationPortMin cannot be greater than AllocationPortMax.</exception>
			public override bool Start(ServerAddress[] udpAddresses, ServerAddress[] tcpAddresses, ServerAddress[] tlsAddresses)
			{
				// Checked here rather than in the setters because min and max can be assigned in
				// either order.
				if (this.AllocationPortMin > this.AllocationPortMax)
				{
					throw new Exception("AllocationPortMin cannot be greater than AllocationPortMax.");
				}

				if (base.Start(udpAddresses, tcpAddresses, tlsAddresses))
				{
					// The first nonce and its hourly rotation are only set up once the base
					// listeners have started.
					this.ProcessNonce();

					return true;
				}
				return false;
			}

			/// <summary>
			/// Stops the server.
			/// </summary>
			/// <returns>A boolean value that represents whether the server was stopped successfully.</returns>
			public override bool Stop()
			{
				if (base.Stop())
				{
					// Stops the current rotation timer before sockets are released.
					this.NonceTimer.Stop();

					// Reserved sockets are closed first, then every allocation together with its
					// relay socket.
					this.RemoveReservations();
					this.RemoveAllocations();

					return true;
				}

				return false;
			}

			/// <summary>
			/// Each tick replaces the nonce; with StaleNonceSecurity on, clients still sending the
			/// old value then get 438 and must retry with the new one.
			/// </summary>
			private void NonceTimerCallback(object state)
			{
				this.ProcessNonce();
			}

			/// <summary>
			/// Replaces the nonce and arms a fresh one-hour timer, so rotation continues because
			/// each callback schedules the next. If the timer cannot start, the failure is only
			/// logged and the current nonce stays in use with no further rotation.
			/// </summary>
			private void ProcessNonce()
			{
				this.Nonce = this.GenerateNonce();

				if (this.Log.IsInfoEnabled && this.StaleNonceSecurity)
				{
					this.Log.Info(string.Format("Nonce updated. ({0})", this.Nonce));
				}

				NonceTimer = new TimeoutTimer(NonceTimerCallback, null);

				try
				{
					NonceTimer.Start(3600000); //1 hour
				}
				catch (Exception ex)
				{
					this.Log.Error("Could not start nonce timer.", ex);
				}
			}

			private string GenerateNonce()
			{
				// Base64 of a random GUID's 16 bytes, 24 characters including padding.
				return Base64.Encode(Guid.NewGuid().ToByteArray());
			}

			private string GenerateRealm()
			{
				// Keeps the first 16 of the 24 Base64 characters, which leaves out the trailing
				// padding.
				return Base64.Encode(Guid.NewGuid().ToByteArray()).Substring(0, 16);
			}

			/// <summary>
			/// Splits incoming bytes by the top two bits of the first byte: 01 is a channel-data
			/// frame with a 4-byte header (channel number, payload length), 00 goes to the STUN
			/// parser, and anything else, or a frame too short to read, returns false with
			/// readLength 0. readLength reports how many bytes were consumed from the buffer.
			/// </summary>
			protected override bool ProcessBuffer(DataBuffer buffer, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress, out int readLength)
			{
				if (buffer.Length > 0)
				{
					int firstByte = buffer.Read8(0) & (int)this.RequestBitmask;

					// All 4 header bytes must be present before the two 16-bit fields are read.
					if (firstByte == (1 << 6) && buffer.Length >= 4) //data
					{
						int channelNumber = buffer.Read16(0);
						int length = buffer.Read16(2);
						int messageLength = length + 4;
						// A frame longer than the bytes received so far falls through to return
						// false with readLength 0.
						if (messageLength <= buffer.Length)
						{
							// Only the payload after the header is forwarded, e.g. a length field
							// of 100 gives Subset(4, 100) and readLength 104.
							this.ProcessChannelData(buffer.Subset(4, length), channelNumber, remoteAddress);
							readLength = messageLength;

							//if tcp, account for padding
							if (tcpServerSocket != null)
							{
								// Stream frames are padded to a multiple of 4: a 5-byte payload
								// gives 9 bytes, remainder 1, so 12 bytes are consumed.
								int remainder = readLength % 4;
								if (remainder > 0)
								{
									readLength = readLength + (4 - remainder);
								}
							}

							return true;
						}
					}
					else if (firstByte == 0) //stun
					{
						return base.ProcessBuffer(buffer, udpServerSocket, tcpServerSocket, localAddress, remoteAddress, out readLength);
					}
				}

				readLength = 0;
				return false;
			}

			/// <summary>
			/// Processes a request.
			/// </summary>
			/// <param name="request">The request.</param>
			/// <param name="udpServerSocket">The UDP server socket that received the request (can be null).</param>
			/// <param name="tcpServerSocket">The TCP server socket that received the request (can be null).</param>
			/// <param name="localAddress">The local address.</param>
			/// <param name="remoteAddress">The remote address.</param>
			/// <returns>A <see cref="Message"/>.</returns>
			protected override Message Process(Message request, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress)
			{
				// A null TCP socket marks a datagram request; TLS is detected from the stream
				// socket's Secure flag.
				bool isUdp = (tcpServerSocket == null);
				bool isSecure = !isUdp && tcpServerSocket.Secure;

				string prefix = GetPrefix(isUdp, isSecure);
				string adverb = string.Empty;

				Message response = null;
				try
				{
					byte[] longTermKeyBytes = null;
					// Send indications produce no response; response stays null and only the relay
					// to the peer happens.
					if (request is SendIndication)
					{
						this.ProcessSendIndication((SendIndication)request, remoteAddress);
					}
					else if (request is AllocateRequest)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processing UDP allocate request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
						// Each handler hands back the long-term key it verified, so the response
						// can be signed below.
						response = this.ProcessAllocateRequest((AllocateRequest)request, ProtocolType.Udp, udpServerSocket, tcpServerSocket, localAddress, remoteAddress, out longTermKeyBytes);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processed UDP allocate request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
					}
					else if (request is RefreshRequest)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processing UDP refresh request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
						response = this.ProcessRefreshRequest((RefreshRequest)request, remoteAddress, out longTermKeyBytes);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processed UDP refresh request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
					}
					else if (request is CreatePermissionRequest)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processing UDP create-permission request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
						response = this.ProcessCreatePermissionRequest((CreatePermissionRequest)request, remoteAddress, out longTermKeyBytes);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processed UDP create-permission request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
					}
					else if (request is ChannelBindRequest)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processing UDP channel-bind request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
						response = this.ProcessChannelBindRequest((ChannelBindRequest)request, remoteAddress, out longTermKeyBytes);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("{0}Processed UDP channel-bind request from {1}{2}.", prefix, remoteAddress.ToString(), adverb));
						}
					}
					else
					{
						response = base.Process(request, udpServerSocket, tcpServerSocket, localAddress, remoteAddress);
					}

					// Non-null only once Authenticate has passed, so later errors such as an
					// allocation mismatch are signed too, while nonce and credential failures go
					// out unsigned. Integrity is set before the fingerprint, which covers it.
					if (longTermKeyBytes != null)
					{
						response.SetMessageIntegrity(new MessageIntegrityAttribute(longTermKeyBytes));
						response.SetFingerprint(new FingerprintAttribute());
					}
				}
				catch (Exception ex)
				{
					// Any exception, e.g. AllocateUdpSocket running out of ports, becomes a
					// server-error response carrying the exception's message.
					response = this.CreateExceptionResponse(request, remoteAddress, new ServerError(ex.Message));
				}

				if (response != null)
				{
					// The request's transmit counter is echoed on every response, error responses
					// included.
					TransactionTransmitCounterAttribute ttca = request.GetTransactionTransmitCounter();
					if (ttca != null)
					{
						response.SetTransactionTransmitCounter(ttca);
					}
				}

				return response;
			}

			/// <summary>
			/// Adds the current nonce and realm to 401 (unauthorized) and 438 (stale nonce) errors,
			/// which the client needs to retry with valid credentials.
			/// </summary>
			protected override Message CreateExceptionResponse(Message request, TransportAddress remoteAddress, Stun.Error error)
			{
				Message response = base.CreateExceptionResponse(request, remoteAddress, error);

				int stunCode = error.StunCode;
				if (stunCode == 401 || stunCode == 438)
				{
					if (this.Nonce != null)
					{
						response.SetNonce(new NonceAttribute(this.Nonce));
					}
					if (this.Realm != null)
					{
						response.SetRealm(new RealmAttribute(this.Realm));
					}
				}

				return response;
			}

			/// <summary>
			/// Turns the nonce check into a result for the handlers: 401 when the nonce is missing,
			/// 438 when it differs from Nonce, or null to carry on.
			/// </summary>
			internal Stun.Error CheckNonce(Message request, TransportAddress remoteAddress, TurnAuthOperation operation)
			{
				bool missingNonce = false;
				if (!this.CheckNonce(request, out missingNonce))
				{
					if (missingNonce)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Could not process {0} request for {1} - missing nonce.", GetOperationName(operation), remoteAddress.ToString()));
						}
						return new UnauthorizedStunError();
					}
					else
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Could not process {0} request for {1} - stale nonce.", GetOperationName(operation), remoteAddress.ToString()));
						}
						return new StaleNonceError();
					}
				}

				return null;
			}

			/// <summary>
			/// Returns true without reading the request when StaleNonceSecurity is off;
			/// missingNonce only distinguishes the two failure cases when this returns false.
			/// </summary>
			internal bool CheckNonce(Message request, out bool missingNonce)
			{
				//if not checking for stale nonce security, all good
				if (!this.StaleNonceSecurity)
				{
					missingNonce = false;
					return true;
				}

				//check to see if the nonce is valid and current
				NonceAttribute nonce = request.GetNonce();
				if (nonce == null)
				{
					missingNonce = true;
					return false;
				}

				missingNonce = false;
				// Only the current value passes; a nonce replaced by the hourly rotation fails as
				// stale.
				return (nonce.Value == Nonce);
			}

			/// <summary>
			/// Maps TryAuthenticate's result to a 401 error or null; a failure with credentials
			/// present is logged as a warning, while a request lacking credentials fails without a
			/// log line. longTermKeyBytes is cleared on every failure so Process never signs with
			/// it.
			/// </summary>
			internal Stun.Error Authenticate(Message request, TransportAddress remoteAddress, TurnAuthOperation operation, out byte[] longTermKeyBytes)
			{
				bool missingCredentials = false;
				if (!this.TryAuthenticate(request, operation, out missingCredentials, out longTermKeyBytes))
				{
					if (!missingCredentials)
					{
						if (this.Log.IsWarnEnabled)
						{
							this.Log.Warn(string.Format("Could not process {0} request for {1} - authentication failed.", GetOperationName(operation), remoteAddress.ToString()));
						}
					}

					longTermKeyBytes = null;
					return new UnauthorizedStunError();
				}

				return null;
			}

			/// <summary>
			/// Requires USERNAME, REALM and MESSAGE-INTEGRITY, asks the callback about the user,
			/// derives the long-term key from a returned password or takes the returned key bytes,
			/// then validates the message integrity with that key. A null callback or a null result
			/// fails.
			/// </summary>
			internal bool TryAuthenticate(Message request, TurnAuthOperation operation, out bool missingCredentials, out byte[] longTermKeyBytes)
			{
				//extract credentials from request
				UsernameAttribute username = request.GetUsername();
				RealmAttribute realm = request.GetRealm();
				MessageIntegrityAttribute messageIntegrity = request.GetMessageIntegrity();

				if (username == null || realm == null || messageIntegrity == null)
				{
					missingCredentials = true;
					longTermKeyBytes = null;
					return false;
				}
				else
				{
					missingCredentials = false;
				}

				//get callback
				Function1<TurnAuthArgs, TurnAuthResult> authCallback = this.AuthCallback;
				if (authCallback != null)
				{
					//lookup user
					TurnAuthArgs args = new TurnAuthArgs(username.Value, realm.Value, operation);
					TurnAuthResult result = authCallback.Invoke(args);
					if (result == null)
					{
						longTermKeyBytes = null;
						return false;
					}

					//determine long-term key bytes
					if (result.Password != null)
					{
						// A password takes precedence over any LongTermKeyBytes also set on the
						// result.
						longTermKeyBytes = Stun.Utility.CreateLongTermKey(username.Value, realm.Value, result.Password);
					}
					else
					{
						longTermKeyBytes = result.LongTermKeyBytes;
					}

					// longTermKeyBytes is still set when this check fails; Authenticate clears it
					// in that case.
					return messageIntegrity.IsValid(longTermKeyBytes);
				}

				longTermKeyBytes = null;
				return false;
			}

			/// <summary>
			/// Ties later requests to the allocating user: the request's username and realm must
			/// equal those stored when the allocation was created. It checks no integrity itself;
			/// each handler calls it only after Authenticate has passed.
			/// </summary>
			private bool Authorize(Allocation allocation, Message request)
			{
				//extract credentials from request
				UsernameAttribute username = request.GetUsername();
				RealmAttribute realm = request.GetRealm();
				MessageIntegrityAttribute messageIntegrity = request.GetMessageIntegrity();

				if (username == null || realm == null || messageIntegrity == null)
				{
					return false;
				}

				//ensure the allocation matches the user
				return (allocation.Username == username.Value && allocation.Realm == realm.Value);
			}

			/// <summary>
			/// Used only in log text; operations without a case here, such as ChannelBind, log as
			/// Unknown.
			/// </summary>
			private string GetOperationName(TurnAuthOperation operation)
			{
				switch (operation)
				{
					case TurnAuthOperation.Allocate:
						return "Allocate";
					case TurnAuthOperation.CreatePermission:
						return "Create-Permission";
					case TurnAuthOperation.Refresh:
						return "Refresh";
					default:
						return "Unknown";
				}
			}

			#region Allocate

			/// <summary>
			/// Overload for callers that do not need the allocation back.
			/// </summary>
			private Message ProcessAllocateRequest(AllocateRequest request, ProtocolType protocolType, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress, out byte[] longTermKeyBytes)
			{
				Allocation allocation = null;

				return this.ProcessAllocateRequest(request, protocolType, udpServerSocket, tcpServerSocket, localAddress, remoteAddress, out longTermKeyBytes, out allocation);
			}

			/// <summary>
			/// Order: nonce, credentials, then under AllocationsLock an existing allocation for
			/// this client address is either answered again or refused as a mismatch; only when
			/// none exists are transport, token and even-port checked and a new allocation created.
			/// </summary>
			private Message ProcessAllocateRequest(AllocateRequest request, ProtocolType protocolType, DatagramSocket udpServerSocket, StreamSocket tcpServerSocket, ServerAddress localAddress, TransportAddress remoteAddress, out byte[] longTermKeyBytes, out Allocation allocation)
			{
				Stun.Error error = null;
				longTermKeyBytes = null;
				allocation = null;

				//check to see if the nonce is valid and current
				error = this.CheckNonce(request, remoteAddress, TurnAuthOperation.Allocate);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//check for valid credentials in the request
				error = this.Authenticate(request, remoteAddress, TurnAuthOperation.Allocate, out longTermKeyBytes);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//extract request attributes
				RequestedTransportAttribute requestedTransport = request.GetRequestedTransport();
				ReservationTokenAttribute tokenReservation = request.GetReservationToken();
				EvenPortAttribute evenPort = request.GetEvenPort();
				LifetimeAttribute lifetime = request.GetLifetime();
				UsernameAttribute username = request.GetUsername();
				RealmAttribute realm = request.GetRealm();
				MessageIntegrityAttribute messageIntegrity = request.GetMessageIntegrity();

				// The lock is held through socket binding and registration, so two allocates from
				// one client address cannot both create allocations.
				lock (this.AllocationsLock)
				{
					//check for existing allocation
					Allocation existingAllocation = null;
					if (this.TryGetAllocationByClientAddress(remoteAddress, out existingAllocation))
					{
						// A matching transaction id means the client resent the same allocate, so
						// the same relay address is answered again; a different id is a second
						// allocation attempt from an address that already has one.
						if (!existingAllocation.TransactionId.SequenceEquals(request.TransactionId))
						{
							string allocationMismatchMessage = string.Format("Could not process allocate request for {0} - allocation already exists (mismatch).", remoteAddress.ToString());
							if (this.Log.IsDebugEnabled)
							{
								this.Log.Debug(allocationMismatchMessage);
							}
							error = new AllocationMismatchError(allocationMismatchMessage);
							return this.CreateExceptionResponse(request, remoteAddress, error);
						}

						int localPort = existingAllocation.LocalPort;
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Socket already allocated on port {0} for {1}.", localPort.ToString(), remoteAddress.ToString()));
						}

						allocation = existingAllocation;
						return this.CreateAllocateResponse(request, existingAllocation, remoteAddress);
					}

					//verify request - requested transport protocol required to create new allocation
					if (requestedTransport == null)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Could not process allocate request for {0} - no requested transport.", remoteAddress.ToString()));
						}
						return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());
					}
					// Only UDP relaying is offered; any other protocol number is refused.
					if (requestedTransport.Protocol != RequestedTransportAttribute.UdpProtocol)
					{
						string unsupportedProtocolMessage = string.Format("Could not process allocate request for {0} - requested transport protocol is not UDP.", remoteAddress.ToString());
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(unsupportedProtocolMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, new UnsupportedTransportProtocolError(unsupportedProtocolMessage));
					}
					// A token claims an already reserved socket while EVEN-PORT asks for a new
					// one, so a request carrying both is refused.
					if (tokenReservation != null && evenPort != null)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Could not process allocate request for {0} - reservation token cannot be sent with even-port attribute.", remoteAddress.ToString()));
						}
						return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());
					}

					//start with the default lifetime
					long adjustedLifetime = this.DefaultAllocateLifetime;

					//override the default lifetime if the client requested one
					if (lifetime != null)
					{
						//if default lifetime is forced, skip clamping to request
						if (!this.ForceDefaultAllocateLifetime)
						{
							// With the defaults, a requested 60 gives 600, 1800 stays 1800 and
							// 86400 gives 3600.
							adjustedLifetime = MathAssistant.Min(this.MaxAllocateLifetime, MathAssistant.Max(this.MinAllocateLifetime, lifetime.Lifetime));
						}
					}

					//extract the socket associated with a reservation token
					DatagramSocket udpSocket = null;
					if (tokenReservation != null)
					{
						// Same Base64 key form that TryAllocateUdpSocketReservation used when
						// storing the socket.
						string reservationKey = Base64.EncodeBuffer(tokenReservation.Token);
						lock (this.ReservationsLock)
						{
							// The entry is removed on lookup, so a token works at most once; an
							// unknown or expired token leaves udpSocket null and a fresh socket is
							// allocated instead.
							if (this.Reservations.TryGetValue(reservationKey, out udpSocket))
							{
								this.Reservations.Remove(reservationKey);
							}
						}
					}

					//allocate a new socket if there is no socket reservation
					DataBuffer reservation = null;
					// When a reserved socket was claimed, reservation stays null and the response
					// carries no new token.
					if (udpSocket == null)
					{
						this.AllocateUdpSocket(localAddress, evenPort, remoteAddress, out udpSocket, out reservation);
					}

					//create an allocation for the client
					if (protocolType == ProtocolType.Tcp)
					{
						// The allocation keeps the server sockets the client arrived on;
						// OnPacketDataReceived uses them to send relayed data back the same way.
						allocation = new UdpAllocation(udpServerSocket, tcpServerSocket, request.TransactionId, reservation, udpSocket, remoteAddress, username.Value, realm.Value, adjustedLifetime, OnUdpDataReceived, OnAllocationExpired);
					}
					else
					{
						allocation = new UdpAllocation(udpServerSocket, tcpServerSocket, request.TransactionId, reservation, udpSocket, remoteAddress, username.Value, realm.Value, adjustedLifetime, OnUdpDataReceived, OnAllocationExpired);
					}
					// Both maps must stay in step; RemoveAllocation deletes from both.
					this.AllocationsByClientAddress[remoteAddress.ToString()] = allocation;
					this.AllocationsByLocalPort[allocation.LocalPort] = allocation;

					((UdpAllocation)allocation).StartReceiving();

					//create response to client
					return this.CreateAllocateResponse(request, allocation, remoteAddress);
				}
			}

			/// <summary>
			/// The relay address uses the socket's public IP when set, else its bound local IP; the
			/// mapped address reports the client's address as seen here, in both XOR and plain
			/// form, and a reservation token is added only when one was just created.
			/// </summary>
			private AllocateResponse CreateAllocateResponse(AllocateRequest request, Allocation allocation, TransportAddress remoteAddress)
			{
				AllocateResponse response = new AllocateResponse(request.TransactionId, true);

				string publicIPAddress = allocation.PublicIPAddress ?? allocation.LocalIPAddress;
				int port = allocation.LocalPort;
				response.SetXorRelayedAddress(new XorRelayedAddressAttribute(publicIPAddress, port, request.TransactionId));
				response.SetLifetime(new LifetimeAttribute(allocation.LastLifetime));

				if (allocation.Reservation != null)
				{
					response.SetReservationToken(new ReservationTokenAttribute(allocation.Reservation));
				}
				
				response.SetXorMappedAddress(new XorMappedAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port, request.TransactionId));
				response.SetMappedAddress(new MappedAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port));

				return response;
			}

			/// <summary>
			/// Tries at most one socket per port in the range: with min 49152 and max 65534 that is
			/// 16383 attempts before throwing.
			/// </summary>
			private void AllocateUdpSocket(ServerAddress localAddress, EvenPortAttribute evenPort, TransportAddress remoteAddress, out DatagramSocket socket, out DataBuffer reservation)
			{
				//continue to attempt to allocate the socket until success or the port range is exhausted
				int attemptsLeft = this.AllocationPortMax - this.AllocationPortMin + 1;
				while (!this.TryAllocateUdpSocket(localAddress, evenPort, remoteAddress, out socket, out reservation))
				{
					if (--attemptsLeft <= 0)
					{
						throw new Exception("Could not allocate UDP socket.");
					}
				}
			}

			/// <summary>
			/// Takes a port and advances the cursor under the lock, then binds outside it. Example
			/// with EVEN-PORT: cursor 49153 moves to 49154, which is used, and the cursor becomes
			/// 49155.
			/// </summary>
			private bool TryAllocateUdpSocket(ServerAddress localAddress, EvenPortAttribute evenPort, TransportAddress remoteAddress, out DatagramSocket socket, out DataBuffer reservation)
			{
				//determine the next port number to allocate
				int nextUdpPort = 0;
				lock (TurnServer.NextUdpPortLock)
				{
					if (this.NextUdpPort == 0)
					{
						this.NextUdpPort = this.AllocationPortMin;
					}

					if (evenPort != null && this.NextUdpPort % 2 != 0) //if even, adjust accordingly
					{
						this.NextUdpPort++;
					}

					// Checked after the even bump, so a cursor pushed past the maximum by that
					// bump also wraps to the minimum.
					if (this.NextUdpPort > this.AllocationPortMax)
					{
						this.NextUdpPort = this.AllocationPortMin;
					}

					nextUdpPort = this.NextUdpPort;
					this.NextUdpPort++;
				}

				//allocate a udp port
				this.CreateUdpSocket(new ServerAddress(localAddress.IPAddress, nextUdpPort, localAddress.PublicIPAddress), out socket);
				// A port that fails to bind returns false so AllocateUdpSocket moves on to the
				// next one.
				if (socket == null)
				{
					reservation = null;
					return false;
				}
				if (this.Log.IsDebugEnabled)
				{
					this.Log.Debug(string.Format("UDP socket allocated on port {0} for {1}.", nextUdpPort.ToString(), remoteAddress.ToString()));
				}

				//if we don't need a reservation, return true
				if (evenPort == null || !evenPort.ReserveNextHigher)
				{
					// Without a reserve-next-higher request, the single bound socket is the whole
					// result.
					reservation = null;
					return true;
				}

				//attempt to get one additional port
				return this.TryAllocateUdpSocketReservation(localAddress, remoteAddress, nextUdpPort + 1, socket, out reservation);
			}

			/// <summary>
			/// Binds port+1 for later use; if that fails, the even socket is closed as well and
			/// false makes the caller try another port, so a pair is either both bound or neither.
			/// On success a random 8-byte token keys the reserved socket, and a 30-second timer
			/// frees it if no allocate claims it.
			/// </summary>
			private bool TryAllocateUdpSocketReservation(ServerAddress localAddress, TransportAddress remoteAddress, int port, DatagramSocket socket, out DataBuffer reservation)
			{
				//allocate a udp port socket
				DatagramSocket reservedSocket = null;
				this.CreateUdpSocket(new ServerAddress(localAddress.IPAddress, port, localAddress.PublicIPAddress), out reservedSocket);
				if (reservedSocket == null) //if it's not available
				{
					//dispose of the previously created socket
					try
					{
						socket.Close();
					}
					catch
					{
					}

					//try again
					reservation = null;
					return false;
				}

				//store a reference to it in the reservations dictionary
#pragma warning disable 618
				reservation = DataBuffer.Allocate(8, false);
#pragma warning restore 618
				LockedRandomizer.NextBytes(reservation.Data);

				// The Base64 string is the dictionary key; the raw bytes go back to the client as
				// the token.
				string reservationKey = Base64.EncodeBuffer(reservation);

				if (this.Log.IsDebugEnabled)
				{
					this.Log.Debug(string.Format("UDP socket reservation {0} created on port {1} for {2}.", reservationKey, port.ToString(), remoteAddress.ToString()));
				}

				lock (this.ReservationsLock)
				{
					this.Reservations[reservationKey] = reservedSocket;
				}

				// The key is passed as timer state so the callback knows which entry to drop.
				TimeoutTimer timer = new TimeoutTimer(ExpireReservedUdpSocket, reservationKey);
				timer.Start(30000); //30 seconds

				return true;
			}

			/// <summary>
			/// Does nothing if the token was already claimed or Stop cleared the map; otherwise
			/// removes the entry, closes its socket ignoring errors, and logs the expiry.
			/// </summary>
			private void ExpireReservedUdpSocket(object state)
			{
				string reservationKey = (string)state;

				DatagramSocket reservedUdpSocket = null;
				lock (this.ReservationsLock)
				{
					if (this.Reservations.TryGetValue(reservationKey, out reservedUdpSocket))
					{
						this.Reservations.Remove(reservationKey);
					}
				}

				if (reservedUdpSocket != null)
				{
					try
					{
						reservedUdpSocket.Close();
					}
					catch (Exception) { }
					finally
					{
						if (this.Log.IsWarnEnabled)
						{
							this.Log.Warn(string.Format("UDP socket reservation {0} has expired and been removed.", reservationKey));
						}
					}
				}
			}

			/// <summary>
			/// Uses the CreateDatagramSocket factory when set and it yields a socket, else a
			/// UdpSocket of the address's family. On a bind failure the socket is closed and the
			/// out value is null, which callers read as port unavailable; nonCriticalBindException
			/// only chooses the log message.
			/// </summary>
			private void CreateUdpSocket(ServerAddress address, out DatagramSocket socket)
			{
				bool ipv6 = (LocalNetwork.GetAddressType(address.IPAddress) == AddressType.IPv6);

				socket = null;
				if (this.CreateDatagramSocket != null)
				{
					socket = this.CreateDatagramSocket(new DatagramSocketCreateArgs(ipv6));
				}
				if (socket == null)
				{
					socket = new UdpSocket(ipv6);
				}
				socket.PublicIPAddress = address.PublicIPAddress;

				bool nonCriticalBindException;
				if (!socket.Bind(address.IPAddress, address.Port, out nonCriticalBindException))
				{
					try
					{
						socket.Close();
					}
					catch
					{
					}
					socket = null;

					if (nonCriticalBindException)
					{
						this.Log.Warn("Could not bind UDP allocation socket. Socket address is in use.");
					}
					else
					{
						this.Log.Warn("Could not bind UDP allocation socket.");
					}
				}
			}

			private void OnUdpDataReceived(UdpAllocation allocation, TransportAddress remoteAddress, DataBuffer buffer)
			{
				this.OnPacketDataReceived(allocation, remoteAddress, buffer);
			}

			/// <summary>
			/// Returns data that reached a relay socket to its client: a peer with a channel
			/// binding gets a compact channel-data frame, any other peer needs a permission for its
			/// IP and is wrapped in a data indication, and unpermitted peers are dropped silently.
			/// Replies use the same UDP or TCP server socket the allocation was made through.
			/// </summary>
			private void OnPacketDataReceived(UdpAllocation allocation, TransportAddress remoteAddress, DataBuffer buffer)
			{
				DatagramSocket udpServerSocket = allocation.UdpServerSocket;
				StreamSocket tcpServerSocket = allocation.TcpServerSocket;
				// Zero means no channel is bound to this peer address, since valid numbers run
				// 0x4000 to 0x7FFE.
				int channelNumber = allocation.HasChannelBindingAddress(remoteAddress);
				if (channelNumber != 0)
				{
					//channel send
					int messageLength = 4 + buffer.Length;
					int remainder;
					if (tcpServerSocket != null)
					{
						// Example over TCP: 10 payload bytes make 14, remainder 2, so 16 bytes are
						// sent, the last 2 as padding.
						remainder = messageLength % 4;
						if (remainder > 0)
						{
							messageLength += (4 - remainder);
						}
					}

#pragma warning disable 618
					// Pooled buffer, returned to the pool once the send call returns.
					DataBuffer channelBuffer = DataBufferPool.Instance.Take(messageLength, false);
#pragma warning restore 618
					channelBuffer.Write16(channelNumber, 0);
					channelBuffer.Write16(buffer.Length, 2);
					channelBuffer.Write(buffer, 4);

					if (udpServerSocket != null)
					{
						udpServerSocket.Send(channelBuffer, allocation.ClientAddress.IPAddress, allocation.ClientAddress.Port);
					}
					else if (tcpServerSocket != null)
					{
						tcpServerSocket.SendAsync(channelBuffer, StreamSendTimeout, null, null);
					}

					channelBuffer.Free();

					return;
				}

				//only forward data from peers the client has granted permission to
				if (!allocation.HasPermission(remoteAddress.IPAddress))
				{
					return;
				}

				//send indication
				DataIndication response = new DataIndication();
				// The XOR peer address is computed with the indication's own transaction id.
				response.SetXorPeerAddress(new XorPeerAddressAttribute(remoteAddress.IPAddress, remoteAddress.Port, response.TransactionId));
				response.SetData(new DataAttribute(buffer));

				// Length is taken after all attributes are set so the buffer fits the whole
				// message.
				int length = response.GetLength();

#pragma warning disable 618
				DataBuffer transmitBuffer = DataBufferPool.Instance.Take(length);
#pragma warning restore 618
				response.WriteTo(transmitBuffer, 0);

				if (udpServerSocket != null)
				{
					udpServerSocket.Send(transmitBuffer, allocation.ClientAddress.IPAddress, allocation.ClientAddress.Port);
				}
				else if (tcpServerSocket != null)
				{
					tcpServerSocket.SendAsync(transmitBuffer, StreamSendTimeout, null, null);
				}

				transmitBuffer.Free();
			}

			/// <summary>
			/// Invoked through the callback given when the allocation was created; it looks the
			/// client up again under the lock, so an allocation already removed by a lookup or a
			/// refresh is skipped.
			/// </summary>
			private void OnAllocationExpired(TransportAddress remoteAddress)
			{
				lock (this.AllocationsLock)
				{
					Allocation allocation = null;
					if (this.AllocationsByClientAddress.TryGetValue(remoteAddress.ToString(), out allocation))
					{
						this.RemoveAllocation(allocation);

						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Socket allocation for {0} has expired and been removed.", remoteAddress.ToString()));
						}
					}
				}
			}

			#endregion

			#region Refresh

			/// <summary>
			/// After nonce and credentials, finds the client's allocation and checks the user
			/// matches; LIFETIME 0 deletes it, otherwise its expiry is extended by a clamped
			/// lifetime and the response reports the granted value.
			/// </summary>
			internal Message ProcessRefreshRequest(RefreshRequest request, TransportAddress remoteAddress, out byte[] longTermKeyBytes)
			{
				Stun.Error error = null;
				longTermKeyBytes = null;

				error = this.CheckNonce(request, remoteAddress, TurnAuthOperation.Refresh);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//check for valid credentials in the request
				error = this.Authenticate(request, remoteAddress, TurnAuthOperation.Refresh, out longTermKeyBytes);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//extract lifetime request attribute
				LifetimeAttribute lifetime = request.GetLifetime();
				// A zero lifetime requests deletion; a missing LIFETIME means an ordinary refresh
				// with the default.
				bool deallocate = (lifetime != null && lifetime.Lifetime == 0);

				Allocation allocation = null;
				lock (this.AllocationsLock)
				{
					if (!this.TryGetAllocationByClientAddress(remoteAddress, out allocation))
					{
						string allocationMismatchMessage = string.Format("Could not process refresh request for {0} - allocation does not exist (mismatch).", remoteAddress.ToString());
						error = new AllocationMismatchError(allocationMismatchMessage);
						// Deleting an allocation that is already gone still gets the mismatch
						// error, only without a log line.
						if (!deallocate)
						{
							if (this.Log.IsDebugEnabled)
							{
								this.Log.Debug(allocationMismatchMessage);
							}
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//verify that the username sent with the packet is the original username that allocated
					if (!this.Authorize(allocation, request))
					{
						string impersonationMessage = string.Format("Could not process refresh request for {0} - authorization failed.", remoteAddress.ToString());
						error = new WrongCredentialsError(impersonationMessage);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(impersonationMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//remove the allocation from the server if specified
					if (deallocate)
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Deallocating socket for {0} by request.", remoteAddress.ToString()));
						}

						this.RemoveAllocation(allocation);
					}
				}

				//extend the allocation
				if (!deallocate)
				{
					//start with the default lifetime
					long adjustedLifetime = this.DefaultRefreshLifetime;

					//override the default lifetime if the client requested one
					if (lifetime != null)
					{
						//if default lifetime is forced, skip clamping to request
						if (!this.ForceDefaultRefreshLifetime)
						{
							// With the defaults, 120 gives 600, 2400 stays 2400 and 7200 gives
							// 3600.
							adjustedLifetime = MathAssistant.Min(this.MaxRefreshLifetime, MathAssistant.Max(this.MinRefreshLifetime, (long)((int)lifetime.Lifetime)));
						}
					}

					if (this.Log.IsDebugEnabled)
					{
						this.Log.Debug(string.Format("Extending allocation expiration for {0} by {1} seconds.", remoteAddress.ToString(), adjustedLifetime.ToString()));
					}

					// Runs outside the lock on the allocation found above.
					allocation.Refresh(adjustedLifetime);
				}

				//send response
				RefreshResponse response = new RefreshResponse(request.TransactionId, true);
				if (!deallocate)
				{
					response.SetLifetime(new LifetimeAttribute(allocation.LastLifetime));
				}
				else
				{
					// A deleted allocation is answered with lifetime 0.
					response.SetLifetime(new LifetimeAttribute(0));
				}
				return response;
			}

			#endregion

			#region CreatePermission

			/// <summary>
			/// Collects every XOR-PEER-ADDRESS in the request, requires at least one, and adds or
			/// extends a permission for each peer IP; the peer port only appears in log text.
			/// </summary>
			internal Message ProcessCreatePermissionRequest(CreatePermissionRequest request, TransportAddress remoteAddress, out byte[] longTermKeyBytes)
			{
				Stun.Error error = null;
				longTermKeyBytes = null;

				error = this.CheckNonce(request, remoteAddress, TurnAuthOperation.CreatePermission);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//check for valid credentials in the request
				error = this.Authenticate(request, remoteAddress, TurnAuthOperation.CreatePermission, out longTermKeyBytes);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//extract peer addresses
				List<XorPeerAddressAttribute> peerAddresses = new List<XorPeerAddressAttribute>();
				foreach (Stun.Attribute current in request.Attributes)
				{
					// Exact type match, so attributes of a derived type are not counted.
					if (current.GetType() == typeof(XorPeerAddressAttribute))
					{
						peerAddresses.Add((XorPeerAddressAttribute)current);
					}
				}
				if (peerAddresses.Count == 0)
				{
					if (this.Log.IsDebugEnabled)
					{
						this.Log.Debug(string.Format("Could not process create-permission request for {0} - no peer addresses.", remoteAddress.ToString()));
					}
					return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());
				}

				Allocation allocation = null;
				lock (this.AllocationsLock)
				{
					if (!this.TryGetAllocationByClientAddress(remoteAddress, out allocation))
					{
						string allocationMismatchMessage = string.Format("Could not process create-permission request for {0} - allocation does not exist (mismatch).", remoteAddress.ToString());
						error = new AllocationMismatchError(allocationMismatchMessage);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(allocationMismatchMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//verify that the username sent with the packet is the original username that allocated
					if (!this.Authorize(allocation, request))
					{
						string impersonationMessage = string.Format("Could not process create-permission request for {0} - authorization failed.", remoteAddress.ToString());
						error = new WrongCredentialsError(impersonationMessage);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(impersonationMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//set peer permissions
					foreach (XorPeerAddressAttribute peerAddress in peerAddresses)
					{
						// True means a new permission was added, false that an existing one was
						// extended.
						if (allocation.AddPermission(peerAddress.IPAddress))
						{
							if (this.Log.IsDebugEnabled)
							{
								this.Log.Debug(string.Format("Adding {0}:{1} allocation permission for {2}.", peerAddress.IPAddress, peerAddress.Port.ToString(), remoteAddress.ToString()));
							}
						}
						else
						{
							if (this.Log.IsDebugEnabled)
							{
								this.Log.Debug(string.Format("Extending {0}:{1} allocation permission for {2}.", peerAddress.IPAddress, peerAddress.Port.ToString(), remoteAddress.ToString()));
							}
						}
					}
				}

				return new CreatePermissionResponse(request.TransactionId, true);
			}

			#endregion

			#region ChannelBind

			/// <summary>
			/// Checks nonce, credentials, peer address and a channel number in 0x4000 to 0x7FFE
			/// before touching allocations; creating the binding, and any conflict with existing
			/// bindings, is left to AddChannelBinding, whose error is returned unchanged.
			/// </summary>
			internal Message ProcessChannelBindRequest(Stun.Turn.ChannelBindRequest request, TransportAddress remoteAddress, out byte[] longTermKeyBytes)
			{
				Stun.Error error = null;
				longTermKeyBytes = null;

				error = this.CheckNonce(request, remoteAddress, TurnAuthOperation.ChannelBind);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//check for valid credentials in the request
				error = this.Authenticate(request, remoteAddress, TurnAuthOperation.ChannelBind, out longTermKeyBytes);
				if (error != null)
				{
					return this.CreateExceptionResponse(request, remoteAddress, error);
				}

				//verify peer address
				XorPeerAddressAttribute peerAddressAttribute = request.GetXorPeerAddress();
				if (peerAddressAttribute == null)
				{
					if (this.Log.IsDebugEnabled)
					{
						this.Log.Debug(string.Format("Could not process channel-bind request for {0} - no peer addresses.", remoteAddress.ToString()));
					}
					return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());
				}

				//verify channel number
				ChannelNumberAttribute channelNumberAttribute = request.GetChannelNumber();
				if (channelNumberAttribute == null)
				{
					if (this.Log.IsDebugEnabled)
					{
						this.Log.Debug(string.Format("Could not process channel-bind request for {0} - no channel number.", remoteAddress.ToString()));
					}
					return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());

				}
				// Example: 0x3FFF and 0x7FFF are refused, 0x4000 and 0x7FFE accepted.
				if (channelNumberAttribute.ChannelNumber < 0x4000 || channelNumberAttribute.ChannelNumber > 0x7FFE)
				{
					if (this.Log.IsDebugEnabled)
					{
						this.Log.Debug(string.Format("Could not process channel-bind request for {0} - invalid channel number.", remoteAddress.ToString()));
					}
					return this.CreateExceptionResponse(request, remoteAddress, new BadRequestError());
				}

				Allocation allocation = null;
				lock (this.AllocationsLock)
				{
					//verify that allocation exists
					if (!this.TryGetAllocationByClientAddress(remoteAddress, out allocation))
					{
						string allocationMismatchMessage = string.Format("Could not process channel-bind request for {0} - allocation does not exist (mismatch).", remoteAddress.ToString());
						error = new AllocationMismatchError(allocationMismatchMessage);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(allocationMismatchMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//verify that the username sent with the packet is the original username that allocated
					if (!this.Authorize(allocation, request))
					{
						string impersonationMessage = string.Format("Could not process channel-bind request for {0} - authorization failed.", remoteAddress.ToString());
						error = new WrongCredentialsError(impersonationMessage);
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(impersonationMessage);
						}
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}

					//create channel binding
					error = allocation.AddChannelBinding(new TransportAddress(peerAddressAttribute.IPAddress, peerAddressAttribute.Port), channelNumberAttribute.ChannelNumber, remoteAddress);
					if (error != null)
					{
						return this.CreateExceptionResponse(request, remoteAddress, error);
					}
				}

				return new ChannelBindResponse(request.TransactionId, true);
			}

			#endregion

			/// <summary>
			/// When true, data for a peer that is another relay on this server goes out through the
			/// network socket instead of being handed over in memory by SendDataToPeer.
			/// </summary>
			public bool DisableBypass
			{
				get;
				set;
			}

			/// <summary>
			/// Relay path that takes no credentials: it needs a peer address and data, an
			/// allocation for the sender and a permission for the peer IP; each failure is logged
			/// and the data dropped. Returns the allocation found, or null.
			/// </summary>
			internal Allocation ProcessSendIndication(SendIndication indication, TransportAddress remoteAddress)
			{
				Allocation allocation = null;

				XorPeerAddressAttribute peerAddressAttribute = indication.GetXorPeerAddress();
				DataAttribute dataAttribute = indication.GetData();

				if (peerAddressAttribute != null && dataAttribute != null)
				{
					lock (this.AllocationsLock)
					{
						if (!this.TryGetAllocationByClientAddress(remoteAddress, out allocation))
						{
							allocation = null;
						}
					}

					if (allocation != null)
					{
						//only relay data to peers the client has granted permission to
						if (allocation.HasPermission(peerAddressAttribute.IPAddress))
						{
							this.SendDataToPeer(dataAttribute.Data, new TransportAddress(peerAddressAttribute.IPAddress, peerAddressAttribute.Port), allocation, remoteAddress, false);
						}
						else
						{
							if (this.Log.IsDebugEnabled)
							{
								this.Log.Debug(string.Format("Could not send data for {0} - no permission for {1}.", remoteAddress.ToString(), peerAddressAttribute.IPAddress));
							}
						}
					}
					else
					{
						if (this.Log.IsDebugEnabled)
						{
							this.Log.Debug(string.Format("Could not send data for {0} - no allocation.", remoteAddress.ToString()));
						}
					}
				}

				return allocation;
			}

			/// <summary>
			/// Maps the channel number back to its bound peer and forwards the payload; a missing
			/// allocation or unbound channel is logged as a warning and the data dropped.
			/// </summary>
			private void ProcessChannelData(DataBuffer buffer, int channelNumber, TransportAddress remoteAddress)
			{
				Allocation allocation = null;

				lock (this.AllocationsLock)
				{
					if (!this.TryGetAllocationByClientAddress(remoteAddress, out allocation))
					{
						allocation = null;
					}
				}

				if (allocation != null)
				{
					TransportAddress peerAddress = allocation.HasChannelBindingNumber(channelNumber);
					if (peerAddress != null)
					{
						this.SendDataToPeer(buffer, peerAddress, allocation, remoteAddress, true);
						return;
					}
					else
					{
						if (this.Log.IsWarnEnabled)
						{
							this.Log.Warn(string.Format("Could not channel-send {0} data for {1} - no channel binding.", channelNumber.ToString(), remoteAddress.ToString()));
						}
					}
				}
				else
				{
					if (this.Log.IsWarnEnabled)
					{
						this.Log.Warn(string.Format("Could not channel-send data for {0} - no allocation.", remoteAddress.ToString()));
					}
				}
			}

			/// <summary>
			/// If the peer address is one of this server's own relay addresses, the data goes
			/// straight to that allocation as though it arrived from this allocation's relay
			/// address, skipping the network; otherwise it is sent from this allocation's socket.
			/// The receiving allocation still applies its channel and permission rules.
			/// </summary>
			private void SendDataToPeer(DataBuffer buffer, TransportAddress peerAddress, Allocation allocation, TransportAddress remoteAddress, bool channel)
			{
				Exception ex = null;

				Allocation serverAllocation = null;
				lock (this.AllocationsLock)
				{
					if (!this.TryGetAllocationByServerAddress(peerAddress, out serverAllocation))
					{
						serverAllocation = null;
					}	
				}

				// The sender's relay address, which the receiving allocation sees as the peer's
				// address.
				TransportAddress serverAddress = new TransportAddress(allocation.PublicIPAddress ?? allocation.LocalIPAddress, allocation.LocalPort);
				if (!this.DisableBypass && serverAllocation != null)
				{
					this.OnPacketDataReceived((UdpAllocation)serverAllocation, serverAddress, buffer);
				}
				else
				{
					if (!((UdpAllocation)allocation).SendData(buffer, peerAddress, out ex))
					{
						if (this.Log.IsWarnEnabled)
						{
							if (channel)
							{
								this.Log.Warn(string.Format("Could not channel-send {0} data for {1}).", peerAddress.ToString(), remoteAddress.ToString()), ex);
							}
							else
							{
								this.Log.Warn(string.Format("Could not send {0} data for {1}.", peerAddress.ToString(), remoteAddress.ToString()), ex);
							}
						}
					}
				}
			}

			/// <summary>
			/// Also removes an expired allocation it finds and reports it as missing; callers that
			/// already hold the lock can call it because C# locks are re-entrant on the same
			/// thread.
			/// </summary>
			private bool TryGetAllocationByClientAddress(TransportAddress clientAddress, out Allocation allocation)
			{
				lock (this.AllocationsLock)
				{
					if (this.AllocationsByClientAddress.TryGetValue(clientAddress.ToString(), out allocation))
					{	
						if (allocation.IsExpired)
						{
							this.RemoveAllocation(allocation);

							if (this.Log.IsWarnEnabled)
							{
								this.Log.Warn(string.Format("Socket allocation for {0} has expired and been removed.", allocation.ClientAddress.ToString()));
							}

							allocation = null; //clear out the allocation
							return false;
						}
						return true;
					}
				}

				allocation = null;
				return false;
			}

			/// <summary>
			/// Matches by port first, then requires the IP to equal the allocation's public IP or,
			/// if none, its local IP, so an address on another host with the same port does not
			/// match.
			/// </summary>
			private bool TryGetAllocationByServerAddress(TransportAddress serverAddress, out Allocation allocation)
			{
				lock (this.AllocationsLock)
				{
					if (this.AllocationsByLocalPort.TryGetValue(serverAddress.Port, out allocation))
					{
						if (allocation.IsExpired)
						{
							this.RemoveAllocation(allocation);

							if (this.Log.IsWarnEnabled)
							{
								this.Log.Warn(string.Format("Socket allocation for {0} has expired and been removed.", allocation.ClientAddress.ToString()));
							}

							allocation = null; //clear out the allocation
							return false;
						}
						else if (serverAddress.IPAddress == (allocation.PublicIPAddress ?? allocation.LocalIPAddress))
						{
							return true;
						}
					}
				}

				allocation = null;
				return false;
			}

			/// <summary>
			/// Removes from both maps and closes the allocation, ignoring any error from Close.
			/// </summary>
			private void RemoveAllocation(Allocation allocation)
			{
				lock (this.AllocationsLock)
				{
					this.AllocationsByClientAddress.Remove(allocation.ClientAddress.ToString());
					this.AllocationsByLocalPort.Remove(allocation.LocalPort);
					try
					{
						allocation.Close();
					}
					catch (Exception)
					{
					}
				}
			}

			/// <summary>
			/// Copies the keys first because RemoveAllocation changes the dictionary being walked.
			/// </summary>
			private void RemoveAllocations()
			{
				lock (this.AllocationsLock)
				{
					List<string> keys = new List<string>();
					foreach (string key in this.AllocationsByClientAddress.Keys)
					{
						keys.Add(key);
					}

					foreach (string key in keys)
					{
						this.RemoveAllocation(this.AllocationsByClientAddress[key]);
					}
				}
			}

			/// <summary>
			/// Closes each reserved socket, ignoring errors, then empties the map; pending expiry
			/// timers then find nothing to remove.
			/// </summary>
			private void RemoveReservations()
			{
				lock (this.ReservationsLock)
				{
					List<string> keys = new List<string>();
					foreach (string key in this.Reservations.Keys)
					{
						keys.Add(key);
					}

					foreach (string key in keys)
					{
						try
						{
							this.Reservations[key].Close();
						}
						catch (Exception)
						{
						}
					}

					this.Reservations.Clear();
				}
			}

			#endregion
		}
	}
}
