/*
 * Declares shared flag and plain enums for protocol features, access modes, data channel and
 * transfer kinds, trace categories, verbosity and connection phase. It also declares the handler
 * signature for operation events that carry an FtpStatusException, the constant error message
 * texts, and the reasons a license check can fail. Nothing here holds state or logic, and the
 * [Flags] enums are combined bitwise.
 */
using System;
using System.Text;
using System.Diagnostics;
using System.Net.Sockets;

[Flags]
internal enum ProtocolFeatures : long
{
  None = 0,
  /// <summary>
  /// All is 2047, the eleven low bits set (2^11 - 1), so it covers every named mode from 1 up to
  /// 1024.
  /// </summary>
  All = 2047,
  Mode32 = 32,
  Mode512 = 512,
  Mode1 = 1,
  Mode64 = 64,
  Mode256 = 256,
  Mode4 = 4,
  Mode8 = 8,
  Mode16 = 16,
  Mode128 = 128,
  Mode1024 = 1024,
};

[Flags]
internal enum AccessMode
{
  /// <summary>
  /// ReadWrite equals Read | Write (1 | 2), so a HasFlag check for either part succeeds on it.
  /// </summary>
  ReadWrite = 3,
  Write = 2,
  Read = 1
}

internal enum DataChannelMode
{
  Active = 1,
  Passive = 2,
};

internal enum TransferKind
{
  Ascii = 0,
  Binary = 1,
  Image = 2,
};

internal delegate void OperationEventHandler(object sender, FtpStatusException e);

internal static class ErrorMessages
{
  public const string IllegalPathCharacters = "Illegal characters in path.";

  public const string PathEmpty = "Path cannot be empty.";

  public const string PathNull = "Path cannot be null.";

  public const string OperationAborted = "The operation was aborted.";

  /// <summary>
  /// The {0} placeholder takes the operation name through string.Format, e.g. "Response" gives
  /// "EndResponse can only be called once."
  /// </summary>
  public const string EndCalledOnce = "End{0} can only be called once.";

  public const string NonExistentMethod = "Non-existant method {0}.";

  public const string InconsistentAsyncMethods = "Inconsistent Begin{0} and End{0} methods. Methods' names or return values are different.";

  public const string SshNotSupported = "You are trying to connect to an SSH server that is not supported by UltimateFtp. Please use UltimateSftp or UltimateSshShellTelnet instead. It is available at http://www.vendor.example/sftp/";

  public const string ImplicitSslNotSupported = "You are trying to connect to an ordinary FTP or explicitly secured FTP/SSL server using the Implicit FTP/SSL mode. Please use Explicit security mode instead.";

  public const string WelcomeTimeout = "No welcome message received within the allowed time. It is possible that you have tried to connect to the server with wrong security settings, be sure that the server is an ordinary FTP or explicitly secured FTP/SSL server and your security settings are correct.";

}
internal enum FtpTraceCategory
{
  Info = 0,
  Command = 1,
  Response = 2,
  // The names other callers use, as aliases.
  Common = Info,
  Ftp = Info,
};
internal enum Verbosity
{
  Off = 0,
  Error = 1,
  Warning = 2,
  Trace = 3,
};
internal enum ConnectionPhase
{
  Closed = 0,
  Connecting = 1,
  Connected = 2,
}

namespace NorraTix.Licensing.Ftp
{
  /// <summary>Reason for not being able to validate the license.</summary>
  public enum UltimateLicenseExceptionStatus
  {
    /// <summary>License unverified for unspecified reason.</summary>
    UnableToValidate = 0,
    /// <summary>License key not signed with special key.</summary>
    KeyNotSigned = 1,
    /// <summary>Key invalid.</summary>
    InvalidKey = 2,
    /// <summary>Key unreadable.</summary>
    UnableToRead = 3,
    /// <summary>Explicit date invalid.</summary>
    InvalidDate = 4,
    /// <summary>License expired.</summary>
    LicenseExpired = 5,
  }
}
