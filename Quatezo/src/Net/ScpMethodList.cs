/*
 * Resolves, once per type load, the Scp methods that the Begin and End wrappers pass to BeginAsync
 * and EndAsync, each picked by name and exact parameter types so overloads stay apart.
 * ValidateMethods hands this class to MethodsValidator. Type.GetMethod returns null when no public
 * method matches, so renaming a listed overload or changing its parameters leaves a null field
 * here.
 */
using System;
using System.CodeDom.Compiler;
using System.Reflection;
using System.IO;
using Quatezo.IO;

namespace Quatezo.Net
{
    internal static class ScpMethodList
    {
        /// <summary>
        /// Type.EmptyTypes selects the parameterless Disconnect overload.
        /// </summary>
        internal static readonly MethodInfo Disconnect = typeof(Scp).GetMethod("Disconnect", Type.EmptyTypes);

        internal static readonly MethodInfo ConnectServerPort = typeof(Scp).GetMethod("Connect", new[] { typeof(string), typeof(int) });

        internal static readonly MethodInfo DownloadFile = typeof(Scp).GetMethod("DownloadFile", new[] { typeof(string), typeof(string) });
        internal static readonly MethodInfo DownloadFileToStream = typeof(Scp).GetMethod("DownloadFile", new[] { typeof(string), typeof(Stream) });

        /// <summary>
        /// Only the four-string overload is listed (user, password, key file, passphrase), matching
        /// the four values BeginAuthenticate passes.
        /// </summary>
        internal static readonly MethodInfo Authenticate = typeof(Scp).GetMethod("Authenticate", new[] { typeof(string), typeof(string), typeof(string), typeof(string) });
        internal static readonly MethodInfo AuthenticateGssApi = typeof(Scp).GetMethod("AuthenticateGssApi", new[] { typeof(string), typeof(string), typeof(string) });

        internal static readonly MethodInfo UploadFileFromFile = typeof(Scp).GetMethod("UploadFile", new[] { typeof(string), typeof(string) });
        internal static readonly MethodInfo UploadFileFromStream = typeof(Scp).GetMethod("UploadFile", new[] { typeof(Stream), typeof(string) });
        
        internal static readonly MethodInfo UploadFilesWithFileList = typeof(Scp).GetMethod("UploadFiles", new[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
        /// <summary>
        /// This overload and the next differ only in the last parameter: TransferOptions here, a
        /// search pattern string below.
        /// </summary>
        internal static readonly MethodInfo UploadFiles = typeof(Scp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string), typeof(TransferOptions) });
        internal static readonly MethodInfo UploadFilesWithSearchPattern = typeof(Scp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string), typeof(string) });
        internal static readonly MethodInfo UploadFilesWithStringList = typeof(Scp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
    }
}
