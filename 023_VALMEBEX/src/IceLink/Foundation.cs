/*
 * Basic building blocks used across the library. The atomic types each wrap a single field that is
 * read and changed through Interlocked or Volatile, and the mutex only ever tries and never waits.
 * Alongside them sit time constants, constraint helpers in which a negative number or a null size
 * means unconstrained, a table-driven CRC-32, and enums for connections, security and statistics.
 * None of these types share state with each other.
 */
using System;
using System.Threading;

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// A long value with atomic operations.
	/// </summary>
	public class AtomicLong
	{
		private long _Value;

		public AtomicLong() { }

		public AtomicLong(long value)
		{
			_Value = value;
		}

		public long Value
		{
			// Interlocked.Read keeps the 64-bit read whole on 32-bit platforms, where a plain long
			// read can tear.
			get { return Interlocked.Read(ref _Value); }
		}

		/// <summary>Adds a value and returns the new value.</summary>
		public long Add(long value)
		{
			return Interlocked.Add(ref _Value, value);
		}

		public long Subtract(long value)
		{
			// Subtracts by adding the negation and, like Add, returns the new value.
			return Interlocked.Add(ref _Value, -value);
		}

		public long Increment()
		{
			// Returns the value after the increment.
			return Interlocked.Increment(ref _Value);
		}

		public long Decrement()
		{
			return Interlocked.Decrement(ref _Value);
		}

		/// <summary>Sets newValue when the value is comparand; returns the value before.</summary>
		public long CompareAndSwap(long comparand, long newValue)
		{
			// The swap succeeded when the result equals comparand. With value 5, CompareAndSwap(5,
			// 9) returns 5 and stores 9; a following CompareAndSwap(4, 9) returns 9 and changes
			// nothing.
			return Interlocked.CompareExchange(ref _Value, newValue, comparand);
		}

		public override string ToString()
		{
			return Value.ToString();
		}
	}

	/// <summary>
	/// An int value with atomic operations.
	/// </summary>
	public class AtomicInteger
	{
		private int _Value;

		public AtomicInteger() { }

		public AtomicInteger(int value)
		{
			_Value = value;
		}

		public int Value
		{
			// A 32-bit read is already atomic, and Volatile.Read adds acquire ordering.
			get { return Volatile.Read(ref _Value); }
		}

		public int Add(int value)
		{
			return Interlocked.Add(ref _Value, value);
		}

		public int Subtract(int value)
		{
			return Interlocked.Add(ref _Value, -value);
		}

		public int Increment()
		{
			return Interlocked.Increment(ref _Value);
		}

		public int Decrement()
		{
			return Interlocked.Decrement(ref _Value);
		}

		public int CompareAndSwap(int comparand, int newValue)
		{
			// Returns the value from before the call, as in AtomicLong.
			return Interlocked.CompareExchange(ref _Value, newValue, comparand);
		}

		public override string ToString()
		{
			return Value.ToString();
		}
	}

	/// <summary>
	/// A non-blocking mutex: TryLock takes it when free, Release frees it.
	/// </summary>
	public class AtomicMutex
	{
		/// <summary>
		/// 0 means free and 1 means held.
		/// </summary>
		private int _Locked;

		public bool TryLock()
		{
			// Succeeds only when it moves the flag from 0 to 1. A second TryLock, even by the
			// holder, returns false until Release.
			return Interlocked.CompareExchange(ref _Locked, 1, 0) == 0;
		}

		public void Release()
		{
			// Frees the lock without checking who took it.
			Interlocked.Exchange(ref _Locked, 0);
		}
	}

	/// <summary>
	/// Time and size constants.
	/// </summary>
	public static class Constants
	{
		/// <summary>
		/// These are .NET ticks of 100 nanoseconds, 10,000 to the millisecond.
		/// </summary>
		public const int TicksPerMillisecond = 10000;
		public const int TicksPerSecond = 10000000;
		/// <summary>
		/// The L suffix makes the product a long, because 10,000,000 × 86,400 = 864,000,000,000
		/// overflows int.
		/// </summary>
		public const long TicksPerDay = TicksPerSecond * 86400L;
		public const int MillisecondsPerSecond = 1000;
		/// <summary>Length of an RTCP report block (RFC 3550 6.4.1).</summary>
		public const int ReportBlockLength = 24;
	}

	/// <summary>
	/// Build information.
	/// </summary>
	public static class Build
	{
		public const int Year = 2019;
		public const int Month = 10;
		public const int Day = 1;
		public const string Version = "3.0.0";

		public static DateTime Date
		{
			// Midnight UTC built from the three constants above.
			get { return new DateTime(Year, Month, Day, 0, 0, 0, DateTimeKind.Utc); }
		}
	}

	/// <summary>
	/// The result of a comparison.
	/// </summary>
	public enum CompareResult
	{
		Negative = -1,
		Equal = 0,
		Positive = 1
	}

	/// <summary>
	/// Int32 helper values.
	/// </summary>
	public static class Int32Library
	{
		public const int NegativeOne = -1;
		public const int Size = 4;
	}

	/// <summary>
	/// Constraint helpers. A negative number or a null size means "unconstrained".
	/// </summary>
	public static class ConstraintUtility
	{
		/// <summary>
		/// A negative side drops out: Min(-1, 5) = 5, Min(3, 5) = 3, and Min(-1, -1) = -1, which
		/// stays unconstrained.
		/// </summary>
		public static int Min(int a, int b) { return a < 0 ? b : (b < 0 ? a : Math.Min(a, b)); }
		public static double Min(double a, double b) { return a < 0 ? b : (b < 0 ? a : Math.Min(a, b)); }
		public static int Max(int a, int b) { return a < 0 ? b : (b < 0 ? a : Math.Max(a, b)); }
		public static double Max(double a, double b) { return a < 0 ? b : (b < 0 ? a : Math.Max(a, b)); }

		/// <summary>
		/// A null size returns the other; otherwise width and height are treated separately, each
		/// by the int rule.
		/// </summary>
		public static Size Min(Size a, Size b)
		{
			if (a == null) return b;
			if (b == null) return a;
			return new Size(Min(a.Width, b.Width), Min(a.Height, b.Height));
		}

		public static Size Max(Size a, Size b)
		{
			if (a == null) return b;
			if (b == null) return a;
			return new Size(Max(a.Width, b.Width), Max(a.Height, b.Height));
		}

		/// <summary>
		/// Either bound may be absent: Clamp(30, -1, 20) = 20, Clamp(5, 10, -1) = 10, and Clamp(-1,
		/// 10, 20) = 10.
		/// </summary>
		public static int Clamp(int value, int min, int max) { return Min(Max(value, min), max); }
		public static double Clamp(double value, double min, double max) { return Min(Max(value, min), max); }
		public static Size Clamp(Size value, Size min, Size max) { return Min(Max(value, min), max); }

		/// <summary>
		/// True only when both bounds are set and the minimum exceeds the maximum.
		/// </summary>
		public static bool OverConstrained(int min, int max) { return min >= 0 && max >= 0 && min > max; }
		public static bool OverConstrained(double min, double max) { return min >= 0 && max >= 0 && min > max; }
		public static bool OverConstrained(Size min, Size max)
		{
			return min != null && max != null && (OverConstrained(min.Width, max.Width) || OverConstrained(min.Height, max.Height));
		}

		/// <summary>
		/// Maps a null size to -1, the unconstrained sentinel the int helpers use.
		/// </summary>
		public static int GetWidth(Size size) { return size == null ? -1 : size.Width; }
		public static int GetHeight(Size size) { return size == null ? -1 : size.Height; }

		/// <summary>
		/// Replaces a negative, unconstrained value with the fallback.
		/// </summary>
		public static int Coalesce(int value, int fallback) { return value < 0 ? fallback : value; }
		public static double Coalesce(double value, double fallback) { return value < 0 ? fallback : value; }
		public static Size Coalesce(Size value, Size fallback) { return value ?? fallback; }
	}

	/// <summary>
	/// Error codes.
	/// </summary>
	public enum ErrorCode
	{
		/// <summary>
		/// The values follow position, starting at zero, so inserting or reordering names changes
		/// their numbers.
		/// </summary>
		ConnectionDeadStream, ConnectionInternalError, ConnectionInvalidArchitecture, ConnectionMissingCryptoAttribute,
		ConnectionMissingDtlsTransport, ConnectionNotEstablished, ConnectionSimulcastNotSupported, ConnectionStreamArchitectureInvalid,
		ConnectionTransportClosed, ConnectionTransportStartError, ConnectionUnsupportedProtectionProfile, ConnectionUnsupportedStreamType,
		DataStreamDirectionCannotBeChanged, DtlsInternalError, DtlsKeyExchangeFailed, DtlsNotReady, IPProtocolMismatch,
		IceConnectivityCheckFailed, IceCreatePermissionError, IceCreatePermissionTimeout, IceLocalRelayedDatagramCandidateError,
		IceLocalServerReflexiveCandidateError, IceSendError, IncompatibleIceSetup, InvalidStreamDirectionChange,
		LocalDescriptionError, MediaTransportFailed, MediaTypeMismatch, ReliableDataChannelOpenError, ReliableDataChannelSendError,
		RemoteDescriptionError, SctpInternalError, SctpInvalidState, SctpNoPayloadData, SctpUnsupportedStream, SocketClosed,
		SocketManagerInvalidState, SocketReceiveError, SocketSendError, StreamDirectionMismatch, StreamDisabled, StreamEncryptionMismatch,
		StunAddressFamilyNotSupported, StunBadRequest, StunIceRoleConflict, StunIntegrityCheckFailure, StunInvalidErrorCode,
		StunInvalidMessageIntegrity, StunInvalidResponseType, StunInvalidTransactionId, StunMissingUsername, StunServerError,
		StunStaleCredentials, StunStaleNonce, StunTryAlternate, StunTurnAllocationMismatch, StunTurnAllocationQuotaReached,
		StunTurnConnectionAlreadyExists, StunTurnConnectionTimeoutOrFailure, StunTurnForbidden, StunTurnInsufficientCapacity,
		StunTurnMobilityForbidden, StunTurnPeerAddressFamilyMismatch, StunTurnUnsupportedTransportProtocol, StunTurnWrongCredentials,
		StunUnauthorized, StunUnknownAttribute, StunUnknownStunErrorCode
	}

	public enum EncryptionMode { Null, NullStrong, NullWeak, Aes128Strong, Aes128Weak }

	public enum EncryptionPolicy { Disabled, Negotiated, Required }

	public enum BundlePolicy { Balanced, Disabled, MaxBundle, MaxCompatibility, Negotiate }

	public enum BandwidthAdaptationPolicy { Disabled, Enabled }

	public enum CcmFirPolicy { Disabled, Negotiated }

	public enum CcmLrrPolicy { Disabled, Negotiated }

	public enum DtlsCipherSuite
	{
		Aes128GcmSha256, Aes128Sha, DhRsaAes128GcmSha256, DhRsaAes128Sha, DheRsaAes128GcmSha256, DheRsaAes128Sha,
		EcdhRsaAes128GcmSha256, EcdhRsaAes128Sha, EcdheEcdsaAes128CbcSha256, EcdheEcdsaAes128GcmSha256, EcdheEcdsaAes128Sha,
		EcdheRsaAes128CbcSha256, EcdheRsaAes128GcmSha256, EcdheRsaAes128Sha, RsaAes128CbcSha256, RsaAes128GcmSha256, RsaAes128Sha
	}

	public enum AsymmetricKeyType { Rsa, Ecdsa }

	public enum HashType { Md5, Sha1, Sha256 }

	public enum EcdsaNamedCurve { P256, P384, P521 }

	public enum Architecture { X86, X64 }

	public enum CryptoLibrary { BouncyCastle }
}

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The type of a candidate, as reported in statistics.
	/// </summary>
	public enum CandidateType
	{
		Unknown = 0,
		Host = 1,
		ServerReflexive = 2,
		PeerReflexive = 3,
		Relayed = 4
	}

	/// <summary>
	/// The state of a candidate pair, as reported in statistics.
	/// </summary>
	public enum CandidatePairState
	{
		New = 1,
		Waiting = 2,
		InProgress = 3,
		Succeeded = 4,
		Failed = 5,
		Closed = 6,
		ConnectivityLost = 7
	}

	/// <summary>
	/// Table-driven reflected CRC-32 (IEEE 802.3 or Castagnoli polynomial).
	/// </summary>
	public class Crc32
	{
		/// <summary>Reflected CRC-32 polynomial (used by the STUN fingerprint).</summary>
		public const uint Crc32Polynomial = 0xEDB88320;

		/// <summary>Reflected CRC-32C polynomial (used by SCTP).</summary>
		public const uint Crc32cPolynomial = 0x82F63B78;

		/// <summary>
		/// Entry i is the remainder of byte i after eight shift steps, which lets Compute handle a
		/// whole byte per step.
		/// </summary>
		private uint[] _Table = new uint[256];

		public Crc32(uint polynomial)
		{
			for (uint i = 0; i < 256; i++)
			{
				var crc = i;
				for (int j = 0; j < 8; j++)
				{
					// Reflected form: shift right, and XOR in the polynomial when the bit shifted
					// out was 1.
					crc = (crc & 1) != 0 ? (crc >> 1) ^ polynomial : crc >> 1;
				}
				_Table[i] = crc;
			}
		}

		public long Compute(byte[] data, int index, int length)
		{
			// Starts from all ones and inverts at the end; a length of 0 returns 0.
			uint crc = 0xFFFFFFFF;
			for (int i = index; i < index + length; i++)
			{
				// Indexes the table with the low byte of crc XOR the next data byte, reading
				// data[index] through data[index + length - 1].
				crc = (crc >> 8) ^ _Table[(crc ^ data[i]) & 0xFF];
			}
			// The uint result widens into long, so it lies between 0 and 4,294,967,295 and is
			// never negative.
			return crc ^ 0xFFFFFFFF;
		}
	}
}

namespace VALMEBEX.IceLink
{
	/// <summary>
	/// The loss pattern a FEC mask is made for.
	/// </summary>
	public enum FecMaskType
	{
		Random,
		Bursty
	}

	/// <summary>
	/// Whether a codec encodes or decodes.
	/// </summary>
	public enum CodecType
	{
		Encode,
		Decode
	}
}
