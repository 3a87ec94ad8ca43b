/*
 * Translates between numeric STUN error codes and the library's ErrorCode values, in both
 * directions. StunCode maps an instance's Code to its numeric value. CreateStunError goes the
 * other way: it takes a numeric code plus the parsed response Message and dispatches to one
 * private factory per code. Each factory builds a typed error subclass, and some copy attributes
 * such as nonce, realm, alternate server, unknown attributes or ICE role out of the message. Three
 * factories require an attribute and return a plain base Error with an invalid-code ErrorCode when
 * it is absent. Codes with no factory yield null.
 */
using System;
using System.Runtime.InteropServices;
using VALMEBEX.IceLink.Stun.Turn;

namespace VALMEBEX.IceLink.Stun
{
	/// <summary>
	/// Represents a STUN error.
	/// </summary>
	[ComVisible(true)]
	abstract public class Error : VALMEBEX.IceLink.Error
	{
		/// <summary>
		/// Gets the STUN error code.
		/// </summary>
		[Obsolete]
		public int StunErrorCode
		{
			get
			{
				// Delegates to StunCode, so both properties always report the same number.
				return StunCode;
			}
		}

		/// <summary>
		/// Gets the STUN error code.
		/// </summary>
		public int StunCode
		{
			get
			{
				// Each ErrorCode is tested once and maps to exactly one number; for example
				// StunStaleNonce yields 438 and StunTurnInsufficientCapacity yields 508.
				if (Code == ErrorCode.StunTryAlternate)
				{
					return 300;
				}
				else if (Code == ErrorCode.StunBadRequest)
				{
					return 400;
				}
				else if (Code == ErrorCode.StunUnauthorized)
				{
					return 401;
				}
				else if (Code == ErrorCode.StunTurnForbidden)
				{
					return 403;
				}
				else if (Code == ErrorCode.StunTurnMobilityForbidden)
				{
					return 405;
				}
				else if (Code == ErrorCode.StunUnknownAttribute)
				{
					return 420;
				}
				else if (Code == ErrorCode.StunStaleCredentials)
				{
					return 430;
				}
				else if (Code == ErrorCode.StunIntegrityCheckFailure)
				{
					return 431;
				}
				else if (Code == ErrorCode.StunMissingUsername)
				{
					return 432;
				}
				else if (Code == ErrorCode.StunTurnAllocationMismatch)
				{
					return 437;
				}
				else if (Code == ErrorCode.StunStaleNonce)
				{
					return 438;
				}
				else if (Code == ErrorCode.StunAddressFamilyNotSupported)
				{
					return 440;
				}
				else if (Code == ErrorCode.StunTurnWrongCredentials)
				{
					return 441;
				}
				else if (Code == ErrorCode.StunTurnUnsupportedTransportProtocol)
				{
					return 442;
				}
				else if (Code == ErrorCode.StunTurnPeerAddressFamilyMismatch)
				{
					return 443;
				}
				else if (Code == ErrorCode.StunTurnConnectionAlreadyExists)
				{
					return 446;
				}
				else if (Code == ErrorCode.StunTurnConnectionTimeoutOrFailure)
				{
					return 447;
				}
				else if (Code == ErrorCode.StunTurnAllocationQuotaReached)
				{
					return 486;
				}
				else if (Code == ErrorCode.StunIceRoleConflict)
				{
					return 487;
				}
				else if (Code == ErrorCode.StunServerError)
				{
					return 500;
				}
				else if (Code == ErrorCode.StunTurnInsufficientCapacity)
				{
					return 508;
				}
				else
				{
					// Any Code not listed above, including ErrorCode values with no STUN number,
					// yields -1 rather than throwing.
					return -1;
				}
			}
		}

		/// <summary>
		/// Creates a new instance of the <see cref="VALMEBEX.IceLink.Stun.Error"/> class.
		/// </summary>
		/// <param name="code">The error code.</param>
		/// <param name="message">The error message.</param>
		public Error(ErrorCode code, string message) : base(code, new Exception(message)) { }

		/// <summary>
		/// Creates a new client STUN exception.
		/// </summary>
		/// <param name="code">The STUN error code.</param>
		/// <param name="message">A STUN message with an error code attribute.</param>
		/// <returns>Returns a new client STUN exception.</returns>
		public static VALMEBEX.IceLink.Error CreateStunError(int code, Message message)
		{
			// The int is compared as its decimal string, so 438 becomes "438" and reaches
			// CreateStaleNonceError. The return type is the base Error because some factories
			// return a base Error when validation fails.
			switch (code.ToString())
			{
				case "300":
					return CreateTryAlternateError(message);
				case "400":
					return CreateBadRequestError(message);
				case "401":
					return CreateUnauthorizedError(message);
				case "403":
					return CreateForbiddenError(message);
				case "405":
					return CreateMobilityForbiddenError(message);
				case "420":
					return CreateUnknownAttributeError(message);
				case "430":
					return CreateStaleCredentialsError(message);
				case "431":
					return CreateIntegrityCheckFailureError(message);
				case "432":
					return CreateMissingUsernameError(message);
				case "437":
					return CreateAllocationMismatchError(message);
				case "438":
					return CreateStaleNonceError(message);
				case "440":
					return CreateAddressFamilyNotSupportedError(message);
				case "441":
					return CreateWrongCredentialsError(message);
				case "442":
					return CreateUnsupportedTransportProtocolError(message);
				case "443":
					return CreatePeerAddressFamilyMismatchError(message);
				case "446":
					return CreateConnectionAlreadyExistsError(message);
				case "447":
					return CreateConnectionTimeoutOrFailureError(message);
				case "486":
					return CreateAllocationQuotaReachedError(message);
				case "487":
					return CreateRoleConflictError(message);
				case "500":
					return CreateServerError(message);
				case "508":
					return CreateInsufficientCapacityError(message);
				default:
					// Any code without a factory, such as 499 or 600, produces null, so callers
					// must check the result before using it.
					return null;
			}
		}

		/// <summary>
		/// Returns the base Error type because both validation failures produce base errors rather
		/// than a Stun.Error subclass.
		/// </summary>
		private static VALMEBEX.IceLink.Error CreateTryAlternateError(Message e)
		{
			// validate
			if(e.GetMessageIntegrity() == null)
			{
				return new VALMEBEX.IceLink.Error(ErrorCode.StunInvalidMessageIntegrity, new Exception("Server responded with 300 Try Alternate, but MESSAGE-INTEGRITY check failed."));
			}

			var alternateServer = e.GetAlternateServer();

			// validate
			if(alternateServer == null)
			{
				// A 300 response that names no alternate server gives the caller nowhere to go, so
				// it becomes StunInvalidErrorCode.
				return new VALMEBEX.IceLink.Error(ErrorCode.StunInvalidErrorCode, new Exception("Server responded with 300 Try Alternate, but ALTERNATE-SERVER is missing."));
			}

			// The ALTERNATE-SERVER attribute is carried on the error so the caller can read where
			// to retry.
			return new TryAlternateStunError("Server responded with 300 Try Alternate.", alternateServer);
		}

		private static Error CreateBadRequestError(Message e)
		{
			return new BadRequestError("Server responded with 400 Bad Request.");
		}

		private static Error CreateUnauthorizedError(Message e)
		{
			// Nonce and realm are passed through as read and may be null; unlike 438, a 401
			// response is not rejected when they are missing.
			var nonce = e.GetNonce();
			var realm = e.GetRealm();

			return new UnauthorizedStunError(nonce, realm, "Server responded with 401 Unauthorized.");
		}

		private static Error CreateForbiddenError(Message e)
		{
			return new ForbiddenError("Server responded with 403 Forbidden.");
		}

		private static Error CreateMobilityForbiddenError(Message e)
		{
			return new MobilityForbiddenError("Server responded with 405 Mobility Forbidden.");
		}

		/// <summary>
		/// Returns the base type so a missing UNKNOWN-ATTRIBUTES list can be reported as
		/// StunInvalidErrorCode.
		/// </summary>
		private static VALMEBEX.IceLink.Error CreateUnknownAttributeError(Message e)
		{
			var unknownAttributes = e.GetUnknownAttributes();

			// validate
			if (unknownAttributes == null)
			{
				return new VALMEBEX.IceLink.Error(ErrorCode.StunInvalidErrorCode, new Exception("Server responded with 420 Unknown Attribute, but UNKNOWN-ATTRIBUTES is missing."));
			}

			return new UnknownAttributeError("Server responded with 420 Unknown Attribute.", unknownAttributes);
		}

		private static VALMEBEX.IceLink.Error CreateStaleNonceError(Message e)
		{
			// Only NONCE is required here; a null realm is still passed to StaleNonceError.
			NonceAttribute nonce = e.GetNonce();
			RealmAttribute realm = e.GetRealm();

			// validate
			if (nonce == null)
			{
				// Without a new nonce the stale-nonce response cannot be acted on, so it is
				// downgraded to an invalid-code error.
				return new VALMEBEX.IceLink.Error(ErrorCode.StunInvalidErrorCode, new Exception("Server responded with 438 Stale Nonce, but NONCE is missing."));
			}

			return new StaleNonceError("Server responded with 438 Stale Nonce.", nonce, realm);
		}

		private static VALMEBEX.IceLink.Error CreateStaleCredentialsError(Message e)
		{
			return new StaleCredentialsError("Server responded with 430 Stale Credentials.");
		}

		private static VALMEBEX.IceLink.Error CreateMissingUsernameError(Message e)
		{
			return new MissingUsernameError("Server responded with 432 Missing Username.");
		}

		private static VALMEBEX.IceLink.Error CreateIntegrityCheckFailureError(Message e)
		{
			return new IntegrityCheckFailureError("Server responded with 431 Integrity Check Failure.");
		}

		private static Error CreateAddressFamilyNotSupportedError(Message e)
		{
			// Unlike the other factories, this one passes no message text, so the error's message
			// comes from that class's own constructor.
			return new AddressFamilyNotSupportedError();
		}

		private static Error CreateServerError(Message e)
		{
			return new ServerError("Server responded with 500 Server Error.");
		}

		private static Error CreateRoleConflictError(Message e)
		{
			// Both ICE role attributes are read and passed on as read; neither is checked for
			// null.
			var controlled = e.GetIceControlled();
			var controlling = e.GetIceControlling();

			// Fully qualified because RoleConflictError is in the Ice namespace rather than in
			// Stun or Stun.Turn.
			return new VALMEBEX.IceLink.Stun.Ice.RoleConflictError("Server responded with 487 Role Conflict.", controlled, controlling);
		}

		/// <summary>
		/// This factory and the TURN factories below read nothing from the message; each returns
		/// its subclass with fixed text naming the numeric code.
		/// </summary>
		private static Error CreateAllocationMismatchError(Message e)
		{
			return new AllocationMismatchError("Server responded with 437 Allocation Mismatch.");
		}

		private static Error CreateWrongCredentialsError(Message e)
		{
			return new WrongCredentialsError("Server responded with 441 Wrong Credentials.");
		}

		private static Error CreateUnsupportedTransportProtocolError(Message e)
		{
			return new UnsupportedTransportProtocolError("Server responded with 442 Unsupported Transport Protocol.");
		}

		private static Error CreatePeerAddressFamilyMismatchError(Message e)
		{
			return new PeerAddressFamilyMismatchError("Server responded with 443 Peer Address Family Mismatch.");
		}

		private static Error CreateConnectionAlreadyExistsError(Message e)
		{
			return new ConnectionAlreadyExistsError("Server responded with 446 Connection Already Exists.");
		}

		private static Error CreateConnectionTimeoutOrFailureError(Message e)
		{
			return new ConnectionTimeoutOrFailureError("Server responded with 447 Connection Timeout or Failure.");
		}

		private static Error CreateAllocationQuotaReachedError(Message e)
		{
			return new AllocationQuotaReachedError("Server responded with 486 Allocation Quota Reached.");
		}

		private static Error CreateInsufficientCapacityError(Message e)
		{
			// 508 is the last code handled by CreateStunError; adding a new code requires a case
			// there, a factory here and a branch in StunCode so both directions stay in step.
			return new InsufficientCapacityError("Server responded with 508 Insufficient Capacity.");
		}
	}
}
