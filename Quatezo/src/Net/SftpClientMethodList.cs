/*
 * Resolves MethodInfo handles for Sftp overloads when the class is initialized and exposes them as
 * static readonly fields, so callers can invoke those overloads through reflection without
 * repeating the lookup. Each overload is picked by its method name plus an exact, ordered list of
 * parameter types. Public overloads use GetMethod(name, types), and the DownloadFileInternal and
 * UploadFileInternal overloads use the Internal flags. A lookup that matches nothing leaves its
 * field null rather than throwing, so renaming or retyping a parameter in Sftp shows up only when
 * the field is checked or used.
 */
using System;
using System.IO;
using System.Reflection;
using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// The Sftp methods that the Begin methods run on a worker thread, looked up once by name and
    /// parameter types; Sftp.ValidateMethods lists a field that found nothing.
    /// </summary>
    internal static class SftpClientMethodList
    {
        /// <summary>
        /// Instance | NonPublic finds only private, protected and internal instance methods;
        /// without Public or Static, a public or static method with the same name and parameters
        /// would not be found by the fields that use these flags.
        /// </summary>
        private const BindingFlags Internal = BindingFlags.Instance | BindingFlags.NonPublic;

        /// <summary>
        /// GetMethod(string, Type[]) searches public members only, and the type array must list the
        /// parameters in declaration order.
        /// </summary>
        public static readonly MethodInfo ConnectServerPort = typeof(Sftp).GetMethod("Connect", new[] { typeof(string), typeof(int) });
        /// <summary>
        /// Type.EmptyTypes selects the overload that takes no parameters, not just any method named
        /// Disconnect.
        /// </summary>
        public static readonly MethodInfo Disconnect = typeof(Sftp).GetMethod("Disconnect", Type.EmptyTypes);
        public static readonly MethodInfo Authenticate = typeof(Sftp).GetMethod("Authenticate", new[] { typeof(string), typeof(string), typeof(string), typeof(string) });
        public static readonly MethodInfo AuthenticateGssApi = typeof(Sftp).GetMethod("AuthenticateGssApi", new[] { typeof(string), typeof(string), typeof(string) });

        /// <summary>
        /// These overloads share names, so only their parameter types tell them apart: for example,
        /// UploadFiles(string, string, TransferOptions) here versus UploadFiles(string, string,
        /// string) in UploadFilesWithSearchPattern.
        /// </summary>
        public static readonly MethodInfo UploadFiles = typeof(Sftp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo UploadFilesWithStringList = typeof(Sftp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo UploadFilesWithFileList = typeof(Sftp).GetMethod("UploadFiles", new[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo UploadFilesWithSearchPattern = typeof(Sftp).GetMethod("UploadFiles", new[] { typeof(string), typeof(string), typeof(string) });
        public static readonly MethodInfo DownloadFiles = typeof(Sftp).GetMethod("DownloadFiles", new[] { typeof(string), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo DownloadFilesWithStringList = typeof(Sftp).GetMethod("DownloadFiles", new[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo DownloadFilesWithFileList = typeof(Sftp).GetMethod("DownloadFiles", new[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo DownloadFilesWithSearchPattern = typeof(Sftp).GetMethod("DownloadFiles", new[] { typeof(string), typeof(string), typeof(string) });
        public static readonly MethodInfo MoveFiles = typeof(Sftp).GetMethod("MoveFiles", new[] { typeof(string), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo MoveFilesWithStringList = typeof(Sftp).GetMethod("MoveFiles", new[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo MoveFilesWithFileList = typeof(Sftp).GetMethod("MoveFiles", new[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
        public static readonly MethodInfo MoveFilesWithSearchPattern = typeof(Sftp).GetMethod("MoveFiles", new[] { typeof(string), typeof(string), typeof(string) });
        /// <summary>
        /// The two-string MoveFiles is a separate overload from the three-string one above, so it
        /// needs its own field.
        /// </summary>
        public static readonly MethodInfo MoveFilesWithoutSearchPattern = typeof(Sftp).GetMethod("MoveFiles", new[] { typeof(string), typeof(string) });

        /// <summary>
        /// The two nulls are the binder (the default) and the parameter modifiers (none). The
        /// stream and path variants of DownloadFileInternal differ in both parameter count and
        /// order: this one starts with object, and the path one starts with FileMode.
        /// </summary>
        public static readonly MethodInfo DownloadFileInternalStream = typeof(Sftp).GetMethod("DownloadFileInternal", Internal, null, new[] { typeof(object), typeof(string), typeof(long), typeof(FileSystem), typeof(string), typeof(Stream), typeof(long), typeof(long), typeof(bool), typeof(bool) }, null);
        public static readonly MethodInfo DownloadFileInternalPath = typeof(Sftp).GetMethod("DownloadFileInternal", Internal, null, new[] { typeof(FileMode), typeof(object), typeof(string), typeof(long), typeof(string), typeof(long), typeof(long), typeof(long) }, null);
        public static readonly MethodInfo UploadFileInternalStream = typeof(Sftp).GetMethod("UploadFileInternal", Internal, null, new[] { typeof(RemoteFileOpenMode), typeof(object), typeof(string), typeof(FileSystem), typeof(string), typeof(Stream), typeof(long), typeof(long), typeof(long), typeof(bool) }, null);
        public static readonly MethodInfo UploadFileInternalPath = typeof(Sftp).GetMethod("UploadFileInternal", Internal, null, new[] { typeof(RemoteFileOpenMode), typeof(object), typeof(string), typeof(string), typeof(long), typeof(long), typeof(long) }, null);

        /// <summary>
        /// ResumeUploadFile has both a Stream overload and a string overload, and ResumeUploadFile2
        /// holds the one whose first parameter is a string.
        /// </summary>
        public static readonly MethodInfo ResumeUploadFile = typeof(Sftp).GetMethod("ResumeUploadFile", new[] { typeof(Stream), typeof(string) });
        public static readonly MethodInfo ResumeUploadFile2 = typeof(Sftp).GetMethod("ResumeUploadFile", new[] { typeof(string), typeof(string) });
        public static readonly MethodInfo ResumeDownloadFile = typeof(Sftp).GetMethod("ResumeDownloadFile", new[] { typeof(string), typeof(string) });
        public static readonly MethodInfo GetSymlinkPath = typeof(Sftp).GetMethod("GetSymlinkPath", new[] { typeof(string) });
        public static readonly MethodInfo GetServerTimeDifference = typeof(Sftp).GetMethod("GetServerTimeDifference", Type.EmptyTypes);
        public static readonly MethodInfo SetFileAttributes = typeof(Sftp).GetMethod("SetFileAttributes", new[] { typeof(string), typeof(SftpFileAttributes) });
        /// <summary>
        /// The bool and SearchCondition parameters must appear in this order; swapping them in the
        /// Sftp signature would leave this field null.
        /// </summary>
        public static readonly MethodInfo SetMultipleFilesAttributes = typeof(Sftp).GetMethod("SetMultipleFilesAttributes", new[] { typeof(string), typeof(SftpFileAttributes), typeof(bool), typeof(SearchCondition) });
    }
}
