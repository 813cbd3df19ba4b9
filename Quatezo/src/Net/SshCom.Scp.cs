/*
 * Holds the fixed English message texts for SCP client errors: connection and authentication
 * state, a connect already in progress, missing credentials, an unknown input stream length, a
 * trial expiry and an unsupported platform.
 */
using System.Net.Sockets;
using System.Security;
using System.Security.Cryptography;
using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// The texts are compile-time constants, so they are baked into any assembly that references
    /// them.
    /// </summary>
    internal class ScpMsgs
    {
        public const string AlreadyAuthenticated = "Already authenticated to the server.";
        public const string AlreadyConnected = "Already connected to the server.";
        public const string ConnectInProgress = "Already connecting to the server.";
        public const string ConnectionClosed = "The server has closed the connection.";
        public const string DemoExpired = "Trial version of Quatezo SFTP for .NET has expired. Please consider registering at http://www.component-vendor.example/component/sftp.net/.";
        public const string DisposedWhileRunning = "Scp object was disposed while an operation was in progress.";
        public const string MissingCredentials = "Either private key or password must be specified.";
        public const string NotAuthenticated = "Not authenticated to the server.";
        public const string NotConnected = "Not connected to the server.";
        public const string UnclassifiableError = "Unclassifiable SCP error.";
        public const string UnknownStreamLength = "Unable to determine input stream length.";
        public const string WrongPlatform =
            "This version of Quatezo SFTP does not support .NET Compact Framework. Please use the CF version.";
    }
}
