/*
 * Maps SRTP protection profiles between their names, their numeric codes and the library's
 * EncryptionMode values, and bundles a profile with its key and salt. ProtectionParameters fills
 * both the string and the code form from whichever one it is given, using the lookups in
 * ProtectionProfile. Every lookup returns 0 or null for an unknown input rather than throwing.
 */
using VALMEBEX.IceLink;

namespace VALMEBEX.IceLink.Srtp {
	/// <summary>
	/// Holds one side's key and salt together with the profile in both forms; only the constructors
	/// set these values.
	/// </summary>
	internal class ProtectionParameters {

		public string ProtectionProfileString { get; private set; }

		public int ProtectionProfileCode { get; private set; }

		public DataBuffer Key { get; private set; }

		public DataBuffer Salt { get; private set; }

		/// <summary>
		/// An unknown profile string yields code 0.
		/// </summary>
		public ProtectionParameters(string protectionProfileString, DataBuffer key, DataBuffer salt) {
			ProtectionProfileString = protectionProfileString;
			ProtectionProfileCode = ProtectionProfile.ProtectionProfileCodeFromString(protectionProfileString);
			Key = key;
			Salt = salt;
		}

		/// <summary>
		/// An unknown code yields a null string, which Context's constructor treats as SRTP
		/// disabled.
		/// </summary>
		public ProtectionParameters(int protectionProfileCode, DataBuffer key, DataBuffer salt) {
			ProtectionProfileCode = protectionProfileCode;
			ProtectionProfileString = ProtectionProfile.ProtectionProfileStringFromCode(protectionProfileCode);
			Key = key;
			Salt = salt;
		}
	}

	internal class ProtectionProfile {
		
		//RFC 3711: https://tools.ietf.org/html/rfc3711#section-5.1.1
		public static readonly string Aes128CmHmacSha180ProtectionProfileString = "SRTP_AES128_CM_HMAC_SHA1_80";
		public static readonly string Aes128CmHmacSha132ProtectionProfileString = "SRTP_AES128_CM_HMAC_SHA1_32";
		//RFC 5764: https://tools.ietf.org/html/rfc5764#section-4.1.2
		public static readonly string NullHmacSha180ProtectionProfileString = "SRTP_NULL_HMAC_SHA1_80";
		public static readonly string NullHmacSha132ProtectionProfileString = "SRTP_NULL_HMAC_SHA1_32"; 

		//RFC 5764 & IANA http://www.iana.org/assignments/srtp-protection/srtp-protection.xhtml
		public static readonly int Aes128CmHmacSha180ProtectionProfileCode = 0x01;
		public static readonly int Aes128CmHmacSha132ProtectionProfileCode = 0x02;
		public static readonly int NullHmacSha180ProtectionProfileCode = 0x05;
		public static readonly int NullHmacSha132ProtectionProfileCode = 0x06;

		/// <summary>
		/// Strong modes map to the _80 profiles (a 10-byte RTP tag in Context) and Weak modes to
		/// the _32 ones (a 4-byte tag); any other mode returns 0.
		/// </summary>
		public static int EncryptionModeToProtectionProfileCode(EncryptionMode encryptionMode) {
			if (encryptionMode == EncryptionMode.Aes128Strong)
			{
				return ProtectionProfile.Aes128CmHmacSha180ProtectionProfileCode;
			}
			else if (encryptionMode == EncryptionMode.Aes128Weak)
			{
				return ProtectionProfile.Aes128CmHmacSha132ProtectionProfileCode;
			}
			else if (encryptionMode == EncryptionMode.NullStrong)
			{
				return ProtectionProfile.NullHmacSha180ProtectionProfileCode;
			}
			else if (encryptionMode == EncryptionMode.NullWeak)
			{
				return ProtectionProfile.NullHmacSha132ProtectionProfileCode;
			}

			return 0;
		}

		/// <summary>
		/// Uses exact, case-sensitive string comparison. No match returns 0, which none of the
		/// profiles here uses.
		/// </summary>
		public static int ProtectionProfileCodeFromString(string profileString) {
			if(profileString == Aes128CmHmacSha180ProtectionProfileString) {
				return Aes128CmHmacSha180ProtectionProfileCode;
			}
			else if(profileString == Aes128CmHmacSha132ProtectionProfileString) {
				return Aes128CmHmacSha132ProtectionProfileCode;
			}
			else if(profileString == NullHmacSha180ProtectionProfileString) {
				return NullHmacSha180ProtectionProfileCode;
			}
			else if(profileString == NullHmacSha132ProtectionProfileString) {
				return NullHmacSha132ProtectionProfileCode;
			}

			return 0;
		}


		/// <summary>
		/// Inverse of ProtectionProfileCodeFromString for the four known codes; 0 or any other code
		/// returns null.
		/// </summary>
		public static string ProtectionProfileStringFromCode(int profileCode) {
			if(profileCode == Aes128CmHmacSha180ProtectionProfileCode) {
				return Aes128CmHmacSha180ProtectionProfileString;
			}
			else if(profileCode == Aes128CmHmacSha132ProtectionProfileCode) {
				return Aes128CmHmacSha132ProtectionProfileString;
			}
			else if(profileCode == NullHmacSha180ProtectionProfileCode) {
				return NullHmacSha180ProtectionProfileString;
			}
			else if(profileCode == NullHmacSha132ProtectionProfileCode) {
				return NullHmacSha132ProtectionProfileString;
			}

			return null;
		}
	}
}
