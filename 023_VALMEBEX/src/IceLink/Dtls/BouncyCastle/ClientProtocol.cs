/*
 * Runs the Bouncy Castle DTLS client handshake, seeded with a new SecureRandom, adding a debug log
 * line for each handshake message. Every override logs which message it is generating or
 * processing, then hands the same arguments to the base implementation and returns its result
 * unchanged. Message handling, validation and ordering all stay with the base protocol.
 */
using Org.BouncyCastle.Crypto.Tls;
using Org.BouncyCastle.Security;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal partial class ClientProtocol : DtlsClientProtocol
	{
		/// <summary>
		/// The SecureRandom is handed to the base protocol, which uses it for the handshake's
		/// random values.
		/// </summary>
		public ClientProtocol() : base(new SecureRandom())
		{
		}

		protected override void ProcessCertificateRequest(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'certificate request' message.");

			base.ProcessCertificateRequest(state, body);
		}

		protected override void ProcessCertificateStatus(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'certificate status' message.");

			base.ProcessCertificateStatus(state, body);
		}

		protected override void ProcessFinished(byte[] body, byte[] expected_verify_data)
		{
			Log.Debug("Processing DTLS 'finished' message.");

			base.ProcessFinished(body, expected_verify_data);
		}

		protected override byte[] ProcessHelloVerifyRequest(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'hello verify request' message.");

			return base.ProcessHelloVerifyRequest(state, body);
		}

		protected override void ProcessNewSessionTicket(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'new session ticket' message.");

			base.ProcessNewSessionTicket(state, body);
		}

		protected override Certificate ProcessServerCertificate(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'server certificate' message.");

			return base.ProcessServerCertificate(state, body);
		}

		protected override void ProcessServerHello(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'server hello' message.");

			base.ProcessServerHello(state, body);
		}

		protected override void ProcessServerKeyExchange(ClientHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'server key exchange' message.");

			base.ProcessServerKeyExchange(state, body);
		}

		protected override byte[] GenerateCertificateVerify(ClientHandshakeState state, DigitallySigned certificateVerify)
		{
			Log.Debug("Generating DTLS 'certificate verify' message.");

			return base.GenerateCertificateVerify(state, certificateVerify);
		}

		/// <summary>
		/// The bytes returned here reach Client.TransportCallback, whose ClientHello check starts
		/// the first flight.
		/// </summary>
		protected override byte[] GenerateClientHello(ClientHandshakeState state, TlsClient client)
		{
			Log.Debug("Generating DTLS 'client hello' message.");

			return base.GenerateClientHello(state, client);
		}

		protected override byte[] GenerateClientKeyExchange(ClientHandshakeState state)
		{
			Log.Debug("Generating DTLS 'client key exchange' message.");

			return base.GenerateClientKeyExchange(state);
		}
	}
}
