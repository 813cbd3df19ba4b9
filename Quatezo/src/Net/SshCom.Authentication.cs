using System;
using System.Text;

using Quatezo.IO;
using Quatezo.Security.Cryptography;

namespace Quatezo.Net
{
	/// <summary>
	/// User authentication (RFC 4252): public key, password with the password change request,
	/// and GSSAPI (RFC 4462).
	/// </summary>
	internal partial class SshCom
	{
		private const string ConnectionService = "ssh-connection";

		/// <summary>
		/// DER object identifiers of the GSSAPI mechanisms offered, in SshGssApiMechanisms order
		/// of preference: Kerberos V5 (1.2.840.113554.1.2.2), then NTLM (1.3.6.1.4.1.311.2.2.10).
		/// </summary>
		private static readonly byte[][] GssApiMechanismOids =
		{
			new byte[] { 0x06, 0x09, 0x2A, 0x86, 0x48, 0x86, 0xF7, 0x12, 0x01, 0x02, 0x02 },
			new byte[] { 0x06, 0x0A, 0x2B, 0x06, 0x01, 0x04, 0x01, 0x82, 0x37, 0x02, 0x02, 0x0A }
		};

		private bool _userAuthService;

		/// <summary>
		/// Logs in with the key first, if one is given, then with the password; fails when the
		/// server accepts neither.
		/// </summary>
		public void Authenticate(string user, string password, SshClientPrivateKey key)
		{
			RequestUserAuthService();
			string methods = null;
			if (key != null && TryPublicKey(user, key, ref methods))
				return;
			if (password != null && TryPassword(user, password, ref methods))
				return;
			throw AuthenticationFailed(methods);
		}

		/// <summary>
		/// Logs in with GSSAPI through the system's security package. The token exchange runs
		/// only once the server has accepted one of the mechanisms.
		/// </summary>
		public void Authenticate(GssApiCredentials credentials)
		{
			RequestUserAuthService();
			MemoryStreamEx request = CreateUserAuthRequest(credentials.UserName, "gssapi-with-mic");
			Packet.Write(request, (uint)GssApiMechanismOids.Length);
			foreach (byte[] oid in GssApiMechanismOids)
				Packet.Write(request, oid, false);
			Send(request);

			string methods = null;
			byte[] reply = WaitReply();
			if (IsAuthenticationResult(reply, ref methods))
				throw AuthenticationFailed(methods);
			var parser = new SshPacketParser(reply, 1, reply.Length - 1, Encoding.UTF8);
			byte[] mechanism = parser.ReadBinary();
			SshGssApiMechanisms chosen = Convert.ToBase64String(mechanism) == Convert.ToBase64String(GssApiMechanismOids[0]) ? SshGssApiMechanisms.KerberosV5 : SshGssApiMechanisms.Ntlm;

			using (var context = new SspiContext(chosen == SshGssApiMechanisms.KerberosV5 ? "Kerberos" : "NTLM", credentials))
			{
				byte[] token = context.Initialize(null);
				while (true)
				{
					if (token != null && token.Length > 0)
					{
						MemoryStreamEx message = CreatePayload(PckTransPacketType.SSH_MSG_USERAUTH_GSSAPI_TOKEN);
						Packet.Write(message, token, false);
						Send(message);
					}
					if (context.IsComplete)
						break;
					reply = WaitReply();
					if (IsAuthenticationResult(reply, ref methods))
						throw AuthenticationFailed(methods);
					parser = new SshPacketParser(reply, 1, reply.Length - 1, Encoding.UTF8);
					switch ((PckTransPacketType)reply[0])
					{
						case PckTransPacketType.SSH_MSG_USERAUTH_GSSAPI_TOKEN:
							token = context.Initialize(parser.ReadBinary());
							break;
						case PckTransPacketType.SSH_MSG_USERAUTH_GSSAPI_ERRTOK:
							throw new SshException(DisconnectReason.NoMoreAuthenticationMethodsAvailable, "The server's GSSAPI context failed.");
						default:
							// SSH_MSG_USERAUTH_GSSAPI_ERROR only informs; the result follows.
							token = null;
							break;
					}
				}
				// The MIC signs what a public key signature would (RFC 4462, section 3.5).
				var signed = new MemoryStreamEx(Encoding.UTF8);
				Packet.Write(signed, _sessionId, false);
				Packet.Write(signed, (byte)PckTransPacketType.SSH_MSG_USERAUTH_REQUEST);
				Packet.Write(signed, credentials.UserName);
				Packet.Write(signed, ConnectionService);
				Packet.Write(signed, "gssapi-with-mic");
				MemoryStreamEx mic = CreatePayload(PckTransPacketType.SSH_MSG_USERAUTH_GSSAPI_MIC);
				Packet.Write(mic, context.Sign(signed.ToArray()), false);
				Send(mic);
			}
			if (!IsAuthenticationResult(WaitReply(), ref methods))
				throw new SshException(DisconnectReason.ProtocolError, "Unexpected reply to the GSSAPI MIC.");
			if (methods != null)
				throw AuthenticationFailed(methods);
		}

		private void RequestUserAuthService()
		{
			if (_userAuthService)
				return;
			MemoryStreamEx request = CreatePayload(PckTransPacketType.SSH_MSG_SERVICE_REQUEST);
			Packet.Write(request, "ssh-userauth");
			Send(request);
			if (WaitReply()[0] != (byte)PckTransPacketType.SSH_MSG_SERVICE_ACCEPT)
				throw new SshException(DisconnectReason.ServiceNotAvailable, "The server refused the authentication service.");
			_userAuthService = true;
		}

		private MemoryStreamEx CreateUserAuthRequest(string user, string method)
		{
			MemoryStreamEx request = CreatePayload(PckTransPacketType.SSH_MSG_USERAUTH_REQUEST);
			Packet.Write(request, user);
			Packet.Write(request, ConnectionService);
			Packet.Write(request, method);
			return request;
		}

		/// <summary>
		/// True for SUCCESS, and for FAILURE, which sets methods to the list of methods that can
		/// continue; false for any other reply.
		/// </summary>
		private static bool IsAuthenticationResult(byte[] reply, ref string methods)
		{
			if (reply[0] == (byte)PckTransPacketType.SSH_MSG_USERAUTH_SUCCESS)
			{
				methods = null;
				return true;
			}
			if (reply[0] != (byte)PckTransPacketType.SSH_MSG_USERAUTH_FAILURE)
				return false;
			methods = new SshPacketParser(reply, 1, reply.Length - 1, Encoding.UTF8).ReadString();
			return true;
		}

		private static SshException AuthenticationFailed(string methods)
		{
			return new SshException(DisconnectReason.NoMoreAuthenticationMethodsAvailable,
				"Authentication failed." + (methods == null ? string.Empty : " The server accepts: " + methods + "."));
		}

		/// <summary>
		/// The publickey method with the signature in the first request (RFC 4252, section 7).
		/// </summary>
		private bool TryPublicKey(string user, SshClientPrivateKey key, ref string methods)
		{
			MemoryStreamEx request = CreateUserAuthRequest(user, "publickey");
			Packet.Write(request, true);
			Packet.Write(request, key.AlgorithmName);
			Packet.Write(request, key.PublicKey, false);
			var signed = new MemoryStreamEx(Encoding.UTF8);
			Packet.Write(signed, _sessionId, false);
			signed.Write(request.GetBuffer(), 0, (int)request.Length);
			Packet.Write(request, key.Sign(signed.ToArray()), false);
			Send(request);
			byte[] reply = WaitReply();
			if (!IsAuthenticationResult(reply, ref methods))
				throw new SshException(DisconnectReason.ProtocolError, "Unexpected reply " + reply[0] + " to the public key.");
			return methods == null;
		}

		/// <summary>
		/// The password method (RFC 4252, section 8), changing the password when the server asks
		/// and the PasswordChangeRequest handler gives a new one.
		/// </summary>
		private bool TryPassword(string user, string password, ref string methods)
		{
			MemoryStreamEx request = CreateUserAuthRequest(user, "password");
			Packet.Write(request, false);
			Packet.Write(request, password);
			Send(request);
			while (true)
			{
				byte[] reply = WaitReply();
				if (IsAuthenticationResult(reply, ref methods))
					return methods == null;
				if (reply[0] != (byte)PckTransPacketType.SSH_MSG_USERAUTH_PASSWD_CHANGEREQ)
					throw new SshException(DisconnectReason.ProtocolError, "Unexpected reply " + reply[0] + " to the password.");
				var parser = new SshPacketParser(reply, 1, reply.Length - 1, Encoding.UTF8);
				var e = new PasswordChangeRequestEventArgs(parser.ReadString(), parser.ReadString());
				PasswordChangeRequestEventHandler handler = PasswordChangeRequest;
				if (handler != null)
					handler(this, e);
				if (string.IsNullOrEmpty(e.NewPassword))
					throw new SshClientException(SshMessages.NewPasswordCannotBeEmpty, SshExceptionStatus.PasswordChangeRequired);
				request = CreateUserAuthRequest(user, "password");
				Packet.Write(request, true);
				Packet.Write(request, password);
				Packet.Write(request, e.NewPassword);
				Send(request);
				password = e.NewPassword;
			}
		}
	}
}
