/*
 * Serializes and parses the SCTP ABORT chunk, and holds the negotiated per-association options:
 * partial reliability, dynamic address reconfiguration, stream counts and receive window. It also
 * defines parameter type codes and a loopback transport that hands each sent buffer straight to
 * its own OnReceive subscribers. AbortChunk.ParseBytes walks the chunk body by handing each error
 * cause to ErrorCause.ParseBytes, and GetBytes rebuilds the same layout from each cause's own
 * bytes. InnerSctpTransport delivers nothing until Start succeeds and nothing after Stop, and it
 * shares its lock object with whoever constructs it.
 */
using System;
using System.Collections.Generic;
using System.Text;
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Sctp
{
    internal class AbortChunk : ControlChunk {

		public bool VerificationTagReflected { get; set; }

		public ErrorCause[] ErrorCauses { get; set; }

		/// <summary>
		/// Both constructors mark the chunk as not bundleable with DATA and SACK chunks. Only this
		/// one also sets ErrorCauses and clears Unrecognized, so the other constructor leaves
		/// ErrorCauses null.
		/// </summary>
		public AbortChunk(bool verificationTagReflected, ErrorCause[] errorCauses) {
			CanBundleWithDataAndSackChunks = false;

			Type = ChunkType.Abort;

			VerificationTagReflected = verificationTagReflected;

			ErrorCauses = errorCauses;

			Unrecognized = false;
		}

		public AbortChunk(bool verificationTagReflected) {
			CanBundleWithDataAndSackChunks = false;

			Type = ChunkType.Abort;

			VerificationTagReflected = verificationTagReflected;
		}

		public override byte[] GetBytes() {
			return GetBytes(this);
		}

		/// <summary>
		/// The layout is a type byte, a flags byte, a two-byte length, then the causes. The length
		/// is computed last and inserted at offset 2. Example: no causes gives a 4-byte chunk, and
		/// one 8-byte cause gives 12.
		/// </summary>
		public static byte[] GetBytes(AbortChunk chunk) {
			ByteCollection payload = new ByteCollection();
			payload.Add(chunk.Type);
			// Only the lowest flag bit is used: 1 when the verification tag is reflected,
			// otherwise 0.
			payload.Add((byte)(chunk.VerificationTagReflected ? 0x01 : 0x00));

			int chunkLength = 4;

			if (chunk.ErrorCauses != null) {
				foreach (ErrorCause errorCause in chunk.ErrorCauses) {
					chunkLength += errorCause.GetBytes().Length;
					payload.AddRange(errorCause.GetBytes());
				}
			}

			payload.InsertRange(2, Binary.ToBytes16(chunkLength, false));

			return payload.ToArray();
		}

		/// <summary>
		/// Expects bytes to start at the chunk's type byte. offsetPlus returns how many bytes were
		/// consumed. It returns 0 together with a null result when any cause fails to parse or the
		/// array is too short, because the exception is swallowed.
		/// </summary>
		public static AbortChunk ParseBytes(byte[] bytes, out int offsetPlus) {
			try {
				// Compares the whole flags byte with 1, so any other set flag bit reads as not
				// reflected.
				bool verificationTagReflected = bytes[1] == 0x01;
				int chunkLength = Binary.FromBytes16(bytes, 2, false);

				// A bare 4-byte chunk has no causes and is built with the constructor that leaves
				// ErrorCauses null.
				if (chunkLength == 4) {
					offsetPlus = 4;

					return new AbortChunk(verificationTagReflected);
				}
				else {
					int cumulativeBytesRead = 4;

					List<ErrorCause> errorCauses = new List<ErrorCause>();

					// Causes follow one another from offset 4 until the running total reaches the
					// declared length. Each parse reports its own length so the loop can advance.
					while (cumulativeBytesRead < chunkLength) {
						int errorCauseLength = 0;

						ErrorCause errorCause = ErrorCause.ParseBytes(bytes, cumulativeBytesRead, out errorCauseLength);

						if (errorCause == null) {
							offsetPlus = 0;
							return null;
						}

						cumulativeBytesRead += errorCauseLength;

						errorCauses.Add(errorCause);
					}

					offsetPlus = cumulativeBytesRead;

					return new AbortChunk(verificationTagReflected, errorCauses.ToArray());
				}
			}
			catch (Exception) {
				offsetPlus = 0;
				return null;
			}
		}
	}

	/// <summary>
	/// Partial-reliability flags for one association: what this endpoint supports, whether the
	/// remote refused it, and whether it is in use.
	/// </summary>
	internal class PartialReliabilitySupportParameters {

		private bool _RemoteIndicatedLackOfPRSupport = false;
		private bool _PartialReliabilityUsedInThisAssociation = false;

		internal bool RemoteIndicatedLackOfPRSupport {
			get { return _RemoteIndicatedLackOfPRSupport; }
			set { _RemoteIndicatedLackOfPRSupport = value; }
		}

		public bool PartialReliabilitySupportedByThisEndpoint { get; internal set; }

		/// <summary>
		/// The getter reads the backing fields, which RemoteIndicatedLackOfPRSupport writes.
		/// The setter keeps the new value unless the remote indicated lack of support, in which
		/// case it stores false.
		/// </summary>
		public bool PartialReliabilityUsedInThisAssociation {
			get {
				// Masking here as well as in the setter means a later refusal from the remote also
				// hides a true value stored earlier, so the order of the two writes does not
				// matter.
				return _PartialReliabilityUsedInThisAssociation && !_RemoteIndicatedLackOfPRSupport;
			}
			set {
				if (!_RemoteIndicatedLackOfPRSupport) {
					_PartialReliabilityUsedInThisAssociation = value;
				} else {
					_PartialReliabilityUsedInThisAssociation = false;
				}
			}
		}


		public PartialReliabilitySupportParameters(bool partialReliabilitySupportedByThisEndpoint) {
			PartialReliabilitySupportedByThisEndpoint = partialReliabilitySupportedByThisEndpoint;
		}
	}

	internal class DynamicAddressReconfigurationSupportParameters {

		public bool DynamicAddressReconfigurationSupportedByThisEndpoint { get; internal set; }

		public bool DynamicAddressReconfigurationUsedInThisAssociation { get; set; }

		public DynamicAddressReconfigurationSupportParameters(bool dynamicAddressReconfigurationSupportedByThisEndpoint) {
			DynamicAddressReconfigurationSupportedByThisEndpoint = dynamicAddressReconfigurationSupportedByThisEndpoint;
		}
	}

	/// <summary>
	/// Immutable after construction: stream counts and the advertised receiver window, with no
	/// checks on the values.
	/// </summary>
	internal class Capabilities {

		private int _RequestedOutboundStreams;

		private int _MaxIncomingStreams;

		private long _AdvertisedReceiverWindow;

		public int RequestedOutboundStreams {
			get {
				return _RequestedOutboundStreams;
			}
		}

		public int MaxIncomingStreams {
			get {
				return _MaxIncomingStreams;
			}
		}

		public long AdvertisedReceiverWindow {
			get {
				return _AdvertisedReceiverWindow;
			}
		}

		public Capabilities(int requestedOutboundStreams, int maxIncomingStreams, long advertisedReceiverWindow) {
			_RequestedOutboundStreams = requestedOutboundStreams;
			_MaxIncomingStreams = maxIncomingStreams;
			_AdvertisedReceiverWindow = advertisedReceiverWindow;
		}
	}

	internal class ParameterType {

		public const int HeartbeatInfo = 0x0001;
		public const int IPv4Address = 0x0005;
		public const int StateCookie = 0x0007;
		public const int UnrecognizedParameter = 0x0008;
		public const int CookiePreservative = 0x0009;
		public const int HostNameAddress = 0x000b;
		public const int SupportedAddressTypes = 0x000C;
		public const int RandomParameter = 0x8002;
		public const int ChunkList = 0x8003;
		public const int RequestedHmacAlgorithmParameter = 0x8004;
		public const int Pad = 0x8005;
		public const int SupportedExtensionsParameter = 0x8008;
		public const int ForwardTsnSupportedParameter = 0xc000;
		public const int ForwardTsnSupported = 0xc000;
	}

	

	/// <summary>
	/// A loopback transport: Send calls this object's own OnReceive handlers instead of writing to
	/// a network.
	/// </summary>
	internal class InnerSctpTransport : VALMEBEX.IceLink.Transport {
		private Scheduler _Scheduler;
		private bool _Active;
		private object _Lock;

		public InnerSctpTransportMode Mode { get; set; }

		public override bool IsClosed {
			get {
				return !_Active;
			}
		}

		/// <summary>
		/// Returns true only on the inactive-to-active transition, so a second Start reports false;
		/// Stop mirrors this. Both take the lock object passed to the constructor.
		/// </summary>
		public bool Start() {
			lock (_Lock) {
				if (!_Active)
				{
					_Active = true;
					return true;
				}
				return false;
			}
		}


		public bool Stop() {
			lock (_Lock)
			{
				if (_Active)
				{
					_Active = false;
					return true;
				}
				return false;
			}
		}

		public InnerSctpTransport(object lockObject, Scheduler scheduler, InnerSctpTransportMode mode) {
			_Lock = lockObject;
			_Scheduler = scheduler;
			Mode = mode;
		}

		public override void Send (DataBuffer buffer)  {
			bool shouldDeliver = false;

			// Sends made while stopped are dropped silently.
			if (!_Active) {
				return;
			}

			// Any exception, whether from parsing or from a handler, is swallowed, so a failed
			// delivery never reaches the caller.
			try
			{
				if (Mode == InnerSctpTransportMode.DeliverAllPackets)
				{
					shouldDeliver = true;
				}
				else if (Mode == InnerSctpTransportMode.FilterOutINITChunks)
				{ 
					//filter out the INIT packet if it comes first
					Packet packet = Packet.ParseBytes(buffer.ToArray());
					// In this mode a buffer that fails to parse is also dropped.
					if (packet != null && packet.Chunks[0].Type != ChunkType.Initiation)
					{
						shouldDeliver = true;
					}
				}

				if (shouldDeliver) {
					// Copying the delegate first means an unsubscribe between the null check and
					// the call cannot leave a null to invoke.
					Action1<DataBuffer> onReceive = OnReceive;

					if (onReceive != null)
					{
						onReceive(buffer);
					}
				}

			}
			catch(Exception)
			{

			}
		}

		public override event Action1<DataBuffer> OnReceive;
	}
}
