using System.IO;
using System.Reflection;

namespace Quatezo.IO
{
    /// <summary>
    /// Methods of FileSystem looked up once by name and parameter types. GetMethod returns null
    /// when no public method matches, so renaming a method or changing its parameters leaves the
    /// field null without a compile error.
    /// </summary>
    internal class MethodList
    {
        /// <summary>
        /// Each array must list the exact parameter types in order; a different overload is not
        /// found.
        /// </summary>
        public static readonly MethodInfo GetDirectorySize = typeof(FileSystem).GetMethod("GetDirectorySize", new[] { typeof(string), typeof(bool), typeof(SearchCondition) });
        public static readonly MethodInfo DeleteDirectory = typeof(FileSystem).GetMethod("DeleteDirectory", new[] { typeof(string), typeof(bool), typeof(SearchCondition) });
        public static readonly MethodInfo SetCurrentDirectory = typeof(FileSystem).GetMethod("SetCurrentDirectory", new[] { typeof(string) });
        public static readonly MethodInfo GetLastWriteTime = typeof(FileSystem).GetMethod("GetLastWriteTime", new[] { typeof(string) });
        public static readonly MethodInfo FileExists = typeof(FileSystem).GetMethod("FileExists", new[] { typeof(string) });
        public static readonly MethodInfo GetFileLength = typeof(FileSystem).GetMethod("GetFileLength", new[] { typeof(string) });
        public static readonly MethodInfo GetFileInfo = typeof(FileSystem).GetMethod("GetFileInfo", new[] { typeof(string) });
        public static readonly MethodInfo ListDirectory = typeof(FileSystem).GetMethod("ListDirectory", new[] { typeof(string), typeof(SearchCondition), typeof(bool) });
        public static readonly MethodInfo ListName = typeof(FileSystem).GetMethod("ListName", new[] { typeof(string) });
        public static readonly MethodInfo ListRawName = typeof(FileSystem).GetMethod("ListRawName", new[] { typeof(string) });
        public static readonly MethodInfo Rename = typeof(FileSystem).GetMethod("Rename", new[] { typeof(string), typeof(string) });
        public static readonly MethodInfo SetLastWriteTime = typeof(FileSystem).GetMethod("SetLastWriteTime", new[] { typeof(string), typeof(System.DateTime) });
        /// <summary>
        /// Synchronize is looked up with a FileSystem, two strings, a bool and SyncOptions, in that
        /// order.
        /// </summary>
        public static readonly MethodInfo Synchronize = typeof(FileSystem).GetMethod("Synchronize", new[] { typeof(FileSystem), typeof(string), typeof(string), typeof(bool), typeof(SyncOptions) });
        public static readonly MethodInfo CreateDirectory = typeof(FileSystem).GetMethod("CreateDirectory", new[] { typeof(string) });
        public static readonly MethodInfo DeleteFile = typeof(FileSystem).GetMethod("DeleteFile", new[] { typeof(string) });
        public static readonly MethodInfo DirectoryExists = typeof(FileSystem).GetMethod("DirectoryExists", new[] { typeof(string) });
    }

    /// <summary>
    /// Transfer configuration options between source <see cref="FileSystem"/> and destination <see cref="FileSystem"/>.
    /// </summary>
    public class TransferOptions
    {
        /// <summary>
        /// These internal flags are set by the transfer code. They are not exposed to callers and
        /// not set by any constructor.
        /// </summary>
        internal bool _internalMove;
        internal bool _internalMoveAll = false;
        internal bool _raiseSyncEvents;
        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="buildTree">If true fill all fields in <see cref="DiskFileInfo"/> with recursive traversal.</param>
        /// <param name="recursive">If true transfer subdirectories recursively.</param>
        /// <param name="createEmptyDirectory">If true create empty directories if parent directory is matched with search condition.</param>
        /// <param name="searchCondition">Search condition to filter files in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="symlinksResolveAction"><see cref="SymlinksResolveAction"/>.</param>
        /// <param name="comparer">Custom comparer.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(bool buildTree, bool recursive, bool createEmptyDirectory, SearchCondition searchCondition, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction, FileComparer comparer, bool setFileDateTime)
        {
            // Every overload ends here. Values are stored without checks. Overloads without the
            // tree, recursion and empty-directory flags set all three to true and skip symlinks.
            // DeleteEmptyDirectories is the only field that starts true without a constructor
            // setting it.
            BuildDirectoryTreeBeforeTransfer = buildTree;
            Recursive = recursive;
            CreateEmptyDirectories = createEmptyDirectory;
            // Overloads taking a pattern wrap it in a NameSearchCondition. A null pattern matches
            // every file. An empty or whitespace-only pattern, or one containing a directory
            // separator, throws ArgumentException. A leading colon makes matching case-sensitive.
            SearchCondition = searchCondition;
            FileExistsResolveAction = fileExistsResolveAction;
            SymlinksResolveAction = symlinksResolveAction;
            // Null when an overload without a comparer is used.
            Comparer = comparer;
            // The parameterless overload passes false here, together with OverwriteAll and no
            // search condition.
            SetFileDateTime = setFileDateTime;
        }
        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="buildTree">If true fill all fields in <see cref="DiskFileInfo"/> with recursive traversal.</param>
        /// <param name="recursive">If true transfer subdirectories recursively.</param>
        /// <param name="createEmptyDirectory">If true create empty directories if parent directory is matched with search condition.</param>
        /// <param name="searchCondition">Search condition to filter files in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="symlinksResolveAction"><see cref="SymlinksResolveAction"/>.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(bool buildTree, bool recursive, bool createEmptyDirectory, SearchCondition searchCondition, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction, bool setFileDateTime)
            : this(buildTree, recursive, createEmptyDirectory, searchCondition, fileExistsResolveAction, symlinksResolveAction, null, setFileDateTime)
        {
        }
        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="buildTree">If true fill all fields in <see cref="DiskFileInfo"/> with recursive traversal.</param>
        /// <param name="recursive">If true transfer subdirectories recursively.</param>
        /// <param name="createEmptyDirectory">If true create empty directories if parent directory is matched with search condition.</param>
        /// <param name="searchPattern">File search filter in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="symlinksResolveAction"><see cref="SymlinksResolveAction"/>.</param>
        /// <param name="comparer">Custom comparer.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(bool buildTree, bool recursive, bool createEmptyDirectory, string searchPattern, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction, FileComparer comparer, bool setFileDateTime)
            : this(buildTree, recursive, createEmptyDirectory, new NameSearchCondition(searchPattern), fileExistsResolveAction, symlinksResolveAction, comparer, setFileDateTime)
        {
        }

        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="buildTree">If true fill all fields in <see cref="DiskFileInfo"/> with recursive traversal.</param>
        /// <param name="recursive">If true transfer subdirectories recursively.</param>
        /// <param name="createEmptyDirectory">If true create empty directories if parent directory is matched with search condition.</param>
        /// <param name="searchPattern">File search filter in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="symlinksResolveAction"><see cref="SymlinksResolveAction"/>.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(bool buildTree, bool recursive, bool createEmptyDirectory, string searchPattern, FileExistsResolveAction fileExistsResolveAction, SymlinksResolveAction symlinksResolveAction, bool setFileDateTime)
            : this(buildTree, recursive, createEmptyDirectory, new NameSearchCondition(searchPattern), fileExistsResolveAction, symlinksResolveAction, null, setFileDateTime)
        {
        }

        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="searchCondition">Search condition to filter files in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(SearchCondition searchCondition, FileExistsResolveAction fileExistsResolveAction, bool setFileDateTime)
            : this(true, true, true, searchCondition, fileExistsResolveAction, SymlinksResolveAction.Skip, null, setFileDateTime)
        { }
        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        /// <param name="searchPattern">File search filter in source folder. If null search all items without filtering.</param>
        /// <param name="fileExistsResolveAction"><see cref="FileExistsResolveAction"/>.</param>
        /// <param name="setFileDateTime">If true set file date and time to match with source file date and time.</param>
        public TransferOptions(string searchPattern, FileExistsResolveAction fileExistsResolveAction, bool setFileDateTime)
            : this(true, true, true, new NameSearchCondition(searchPattern), fileExistsResolveAction, SymlinksResolveAction.Skip, null, setFileDateTime)
        { }

        /// <summary>
        /// Create new instance of class <see cref="TransferOptions"/>.
        /// </summary>
        public TransferOptions()
            : this(true, true, true, (SearchCondition)null, FileExistsResolveAction.OverwriteAll, SymlinksResolveAction.Skip, null, false)
        {
        }


        /// <summary>
        /// If true fill all fields in <see cref="DiskFileInfo"/> with recursive traversal.
        /// </summary>
        public bool BuildDirectoryTreeBeforeTransfer;
        /// <summary>
        /// If true transfer subdirectories recursively.
        /// </summary>
        public bool Recursive;
        /// <summary>
        /// Scan all directories to detect subdirectories MEETS the search condition or those contain the files that MEETS the search condition.
        /// </summary>
        public bool ScanSubDirectoriesMatchedSearchCondition;
        /// <summary>
        /// delete directory if is empty; false to disable directory transfer (subdirectories and files only will be transferred).
        /// </summary>
        public bool DeleteEmptyDirectories = true;
        /// <summary>
        /// tru to delete files and directories to move.
        /// </summary>
        public bool MoveFiles;
        /// <summary>
        /// If true create empty directories if parent directory is matched with search condition.
        /// </summary>
        public bool CreateEmptyDirectories;
        public bool SearchConditionCombinedWithMasksInSourcePath;

        /// <summary>
        /// <see cref="Quatezo.IO.SymlinksResolveAction"/>.
        /// </summary>
        public SymlinksResolveAction SymlinksResolveAction;

        /// <summary>
        /// <see cref="FileExistsResolveAction"/>.
        /// </summary>
        public FileExistsResolveAction FileExistsResolveAction;

        /// <summary>
        /// Search condition to filter files in source folder. If null search all items without filtering.
        /// </summary>
        public SearchCondition SearchCondition;

        /// <summary>
        /// If true set file date and time to match with source file date and time.
        /// </summary>
        public bool SetFileDateTime;

        /// <summary>
        /// If true file transfer is stopped if SetFileDateTime property is true
        /// and set file date and time failed with error (ex: currentl user is not owner of file).
        /// If false file is uploaded but date and time of file is current.
        /// Default is false for compatibility with older versions.
        /// </summary>
        public bool FailedOnSetFileDateTimeError;

        /// <summary>
        /// Custom <see cref="FileComparer"/> of source type.
        /// </summary>
        public FileComparer Comparer;

        /// <summary>
        /// Not set by any constructor; these stay null unless assigned.
        /// </summary>
        public object[] SrcConnectionParameters;
        public object[] SrcAuthenticationParameters;

        public object[] DestConnectionParameters;

        public object[] DestAuthenticationParameters;
    }

}
