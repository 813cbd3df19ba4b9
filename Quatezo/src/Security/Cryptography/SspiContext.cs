/*
 * Wraps one SSPI client context for GSSAPI authentication. The constructor acquires outbound
 * credentials for the named package, from an explicit identity when a password or domain is given.
 * Initialize is then called with each server token, the first time with null, and its returned
 * token is sent until IsComplete turns true; Sign makes a MIC with the established context. Each
 * native call gets its buffers pinned or allocated only for that call and freed in a finally
 * block, and Dispose releases the context, if one was created, and the credentials.
 */
using System;
using System.Runtime.InteropServices;

using Quatezo.Net;

namespace Quatezo.Security.Cryptography
{
	/// <summary>
	/// A client security context of a Windows security package (SSPI: "Kerberos" or "NTLM"),
	/// for GSSAPI user authentication. Where the system has no secur32.dll the first call fails,
	/// which surfaces as a failed authentication.
	/// </summary>
	internal sealed class SspiContext : IDisposable
	{
		private const int SEC_E_OK = 0;
		/// <summary>
		/// Returned while more tokens must be exchanged; Initialize does not treat it as an error.
		/// </summary>
		private const int SEC_I_CONTINUE_NEEDED = 0x00090312;
		private const int SECBUFFER_DATA = 1;
		private const int SECBUFFER_TOKEN = 2;
		private const int SECPKG_ATTR_SIZES = 0;
		private const int SEC_WINNT_AUTH_IDENTITY_UNICODE = 2;
		/// <summary>
		/// The size of the unmanaged output buffer allocated on each Initialize call.
		/// </summary>
		private const int MaximumToken = 65536;

		private SecHandle _credentials;
		private SecHandle _context;
		/// <summary>
		/// Set after the first InitializeSecurityContext, so later calls pass the existing context
		/// and Dispose deletes it.
		/// </summary>
		private bool _hasContext;
		private readonly string _target;
		private bool _complete;

		[StructLayout(LayoutKind.Sequential)]
		private struct SecHandle
		{
			public IntPtr Lower;
			public IntPtr Upper;
		}

		[StructLayout(LayoutKind.Sequential)]
		private struct SecBuffer
		{
			public int Size;
			public int Type;
			public IntPtr Buffer;
		}

		[StructLayout(LayoutKind.Sequential)]
		private struct SecBufferDesc
		{
			public int Version;
			public int Count;
			public IntPtr Buffers;
		}

		/// <summary>
		/// The lengths count UTF-16 characters without a terminator, which is what string.Length
		/// gives.
		/// </summary>
		[StructLayout(LayoutKind.Sequential, CharSet = CharSet.Unicode)]
		private class AuthIdentity
		{
			public string User;
			public int UserLength;
			public string Domain;
			public int DomainLength;
			public string Password;
			public int PasswordLength;
			public int Flags = SEC_WINNT_AUTH_IDENTITY_UNICODE;
		}

		[DllImport("secur32.dll", CharSet = CharSet.Unicode)]
		private static extern int AcquireCredentialsHandle(string principal, string package, CredentialUse credentialUse, IntPtr logonId,
			AuthIdentity authData, IntPtr getKeyFunction, IntPtr getKeyArgument, out SecHandle credentials, out long expiry);

		/// <summary>
		/// The first-call form, with pointer arguments where no context or input exists yet.
		/// </summary>
		[DllImport("secur32.dll", CharSet = CharSet.Unicode)]
		private static extern int InitializeSecurityContext(ref SecHandle credentials, IntPtr context, string targetName, ContextReq requirements,
			int reserved1, DataRepresentation targetDataRepresentation, IntPtr input, int reserved2, ref SecHandle newContext,
			ref SecBufferDesc output, out ContextReq attributes, out long expiry);

		[DllImport("secur32.dll", CharSet = CharSet.Unicode)]
		private static extern int InitializeSecurityContext(ref SecHandle credentials, ref SecHandle context, string targetName, ContextReq requirements,
			int reserved1, DataRepresentation targetDataRepresentation, ref SecBufferDesc input, int reserved2, ref SecHandle newContext,
			ref SecBufferDesc output, out ContextReq attributes, out long expiry);

		[DllImport("secur32.dll")]
		private static extern int QueryContextAttributes(ref SecHandle context, int attribute, out SecPkgContextSizes sizes);

		[DllImport("secur32.dll")]
		private static extern int MakeSignature(ref SecHandle context, int qualityOfProtection, ref SecBufferDesc message, int sequence);

		[DllImport("secur32.dll")]
		private static extern int DeleteSecurityContext(ref SecHandle context);

		[DllImport("secur32.dll")]
		private static extern int FreeCredentialsHandle(ref SecHandle credentials);

		public SspiContext(string package, GssApiCredentials credentials)
		{
			// The service principal is "host/" followed by the target name.
			_target = "host/" + credentials.TargetName;
			AuthIdentity identity = null;
			// With a null identity the package uses the credentials of the current logon.
			if (credentials.Password != null || credentials.Domain != null)
			{
				identity = new AuthIdentity();
				identity.User = credentials.UserName;
				identity.UserLength = credentials.UserName == null ? 0 : credentials.UserName.Length;
				identity.Domain = credentials.Domain;
				identity.DomainLength = credentials.Domain == null ? 0 : credentials.Domain.Length;
				identity.Password = credentials.Password;
				identity.PasswordLength = credentials.Password == null ? 0 : credentials.Password.Length;
			}
			long expiry;
			int status;
			try
			{
				status = AcquireCredentialsHandle(null, package, CredentialUse.Outbound, IntPtr.Zero, identity, IntPtr.Zero, IntPtr.Zero, out _credentials, out expiry);
			}
			catch (Exception x) when (x is DllNotFoundException || x is EntryPointNotFoundException)
			{
				throw new SshException(DisconnectReason.NoMoreAuthenticationMethodsAvailable, false, "GSSAPI needs a security package, which this system lacks.", x);
			}
			Check(status, "AcquireCredentialsHandle");
		}

		/// <summary>
		/// The context is established; the last token, if any, still has to be sent.
		/// </summary>
		public bool IsComplete
		{
			get { return _complete; }
		}

		/// <summary>
		/// Takes the server's token (null at first) and returns the next token to send.
		/// </summary>
		public byte[] Initialize(byte[] input)
		{
			IntPtr outputToken = Marshal.AllocHGlobal(MaximumToken);
			var buffers = new SecBuffer[] { new SecBuffer { Size = MaximumToken, Type = SECBUFFER_TOKEN, Buffer = outputToken } };
			GCHandle outputBuffers = GCHandle.Alloc(buffers, GCHandleType.Pinned);
			// A null input still pins an empty array, so the input buffer points at valid memory
			// with size 0.
			GCHandle inputData = GCHandle.Alloc(input ?? new byte[0], GCHandleType.Pinned);
			var inputBuffers = new SecBuffer[] { new SecBuffer { Size = input == null ? 0 : input.Length, Type = SECBUFFER_TOKEN, Buffer = inputData.AddrOfPinnedObject() } };
			GCHandle inputPinned = GCHandle.Alloc(inputBuffers, GCHandleType.Pinned);
			try
			{
				var output = new SecBufferDesc { Count = 1, Buffers = outputBuffers.AddrOfPinnedObject() };
				var inputDescription = new SecBufferDesc { Count = 1, Buffers = inputPinned.AddrOfPinnedObject() };
				ContextReq requirements = ContextReq.MUTUAL_AUTH | ContextReq.INTEGRITY;
				ContextReq attributes;
				long expiry;
				// Later calls pass the context in and receive it back in the same handle; the
				// first passes none and no input.
				int status = _hasContext
					? InitializeSecurityContext(ref _credentials, ref _context, _target, requirements, 0, DataRepresentation.SECURITY_NATIVE_DREP, ref inputDescription, 0, ref _context, ref output, out attributes, out expiry)
					: InitializeSecurityContext(ref _credentials, IntPtr.Zero, _target, requirements, 0, DataRepresentation.SECURITY_NATIVE_DREP, IntPtr.Zero, 0, ref _context, ref output, out attributes, out expiry);
				// Any status other than SEC_E_OK or SEC_I_CONTINUE_NEEDED throws.
				if (status != SEC_I_CONTINUE_NEEDED)
					Check(status, "InitializeSecurityContext");
				_hasContext = true;
				// Only SEC_E_OK means the context is established; with CONTINUE_NEEDED a server
				// token must follow.
				_complete = status == SEC_E_OK;
				// The package rewrites Size in the pinned buffers array to the token's real
				// length, so the copy takes only that many bytes.
				var token = new byte[buffers[0].Size];
				Marshal.Copy(outputToken, token, 0, token.Length);
				return token;
			}
			finally
			{
				// The handles and the buffer are freed even when a call throws.
				inputPinned.Free();
				inputData.Free();
				outputBuffers.Free();
				Marshal.FreeHGlobal(outputToken);
			}
		}

		/// <summary>
		/// The MIC of data (GSS_GetMIC).
		/// </summary>
		public byte[] Sign(byte[] data)
		{
			SecPkgContextSizes sizes;
			// cbMaxSignature bounds the MIC size, so the signature buffer can hold any result.
			Check(QueryContextAttributes(ref _context, SECPKG_ATTR_SIZES, out sizes), "QueryContextAttributes");
			var signature = new byte[sizes.cbMaxSignature];
			GCHandle dataPinned = GCHandle.Alloc(data, GCHandleType.Pinned);
			GCHandle signaturePinned = GCHandle.Alloc(signature, GCHandleType.Pinned);
			var buffers = new SecBuffer[]
			{
				new SecBuffer { Size = data.Length, Type = SECBUFFER_DATA, Buffer = dataPinned.AddrOfPinnedObject() },
				new SecBuffer { Size = signature.Length, Type = SECBUFFER_TOKEN, Buffer = signaturePinned.AddrOfPinnedObject() }
			};
			GCHandle buffersPinned = GCHandle.Alloc(buffers, GCHandleType.Pinned);
			try
			{
				var message = new SecBufferDesc { Count = 2, Buffers = buffersPinned.AddrOfPinnedObject() };
				Check(MakeSignature(ref _context, 0, ref message, 0), "MakeSignature");
				// MakeSignature sets the actual MIC length in the second buffer; the copy trims
				// the array to it.
				var mic = new byte[buffers[1].Size];
				Array.Copy(signature, mic, mic.Length);
				return mic;
			}
			finally
			{
				buffersPinned.Free();
				signaturePinned.Free();
				dataPinned.Free();
			}
		}

		private static void Check(int status, string call)
		{
			// The call name and the status as eight hex digits go into the message.
			if (status != SEC_E_OK)
				throw new SshException(DisconnectReason.NoMoreAuthenticationMethodsAvailable, call + " failed with 0x" + status.ToString("X8") + ".");
		}

		public void Dispose()
		{
			// A context exists only after Initialize has run once.
			if (_hasContext)
				DeleteSecurityContext(ref _context);
			FreeCredentialsHandle(ref _credentials);
		}
	}
}
