/*
 * Adds debug logging around the library's DTLS server handshake: each override writes one line
 * naming the client message being processed or the server message being generated, then calls the
 * base implementation with the same arguments and returns its result. The constructor supplies a
 * new SecureRandom as the handshake's source of random values.
 */
using Org.BouncyCastle.Crypto.Tls;
using Org.BouncyCastle.Security;

namespace VALMEBEX.IceLink.Dtls.BouncyCastle
{
	internal partial class ServerProtocol : DtlsServerProtocol
	{
		/// <summary>
		/// Each instance gets its own SecureRandom, and Server creates a new ServerProtocol on
		/// every Open.
		/// </summary>
		public ServerProtocol()
			: base(new SecureRandom())
		{
		}

		/// <summary>
		/// Logging comes before the base call, so a failure inside the base still leaves the step
		/// it happened in visible in the log.
		/// </summary>
		protected override void ProcessCertificateVerify(DtlsServerProtocol.ServerHandshakeState state, byte[] body, TlsHandshakeHash prepareFinishHash)
		{
			Log.Debug("Processing DTLS 'certificate verify' message.");
			base.ProcessCertificateVerify(state, body, prepareFinishHash);
		}

		protected override void ProcessClientCertificate(DtlsServerProtocol.ServerHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'client certificate' message.");
			base.ProcessClientCertificate(state, body);
		}

		protected override void ProcessClientHello(DtlsServerProtocol.ServerHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'client hello' message.");
			base.ProcessClientHello(state, body);
		}

		protected override void ProcessClientKeyExchange(DtlsServerProtocol.ServerHandshakeState state, byte[] body)
		{
			Log.Debug("Processing DTLS 'client key exchange' message.");
			base.ProcessClientKeyExchange(state, body);
		}

		protected override void ProcessFinished(byte[] body, byte[] expected_verify_data)
		{
			Log.Debug("Processing DTLS 'finished' message.");
			base.ProcessFinished(body, expected_verify_data);
		}

		/// <summary>
		/// Returns the base encoding untouched, so the logged step has no effect on the bytes sent.
		/// </summary>
		protected override byte[] GenerateCertificateRequest(DtlsServerProtocol.ServerHandshakeState state, CertificateRequest certificateRequest)
		{
			Log.Debug("Generating DTLS 'certificate request' message.");
			return base.GenerateCertificateRequest(state, certificateRequest);
		}

		protected override byte[] GenerateCertificateStatus(DtlsServerProtocol.ServerHandshakeState state, CertificateStatus certificateStatus)
		{
			Log.Debug("Generating DTLS 'certificate status' message.");
			return base.GenerateCertificateStatus(state, certificateStatus);
		}

		protected override byte[] GenerateNewSessionTicket(DtlsServerProtocol.ServerHandshakeState state, NewSessionTicket newSessionTicket)
		{
			Log.Debug("Generating DTLS 'new session ticket' message.");
			return base.GenerateNewSessionTicket(state, newSessionTicket);
		}

		protected override byte[] GenerateServerHello(DtlsServerProtocol.ServerHandshakeState state)
		{
			Log.Debug("Generating DTLS 'server hello' message.");
			return base.GenerateServerHello(state);
		}
	}
}
