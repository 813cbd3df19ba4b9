using System;
using System.ComponentModel;
using System.IO;
using Quatezo.IO;

namespace Quatezo.Net
{
    partial class Scp
    {
        /// <summary>Gets the current directory of the file system.</summary>
        /// <returns>Returns in all cases the empty string, as SCP does not support directories.</returns>
        public override string GetCurrentDirectory()
        {
            return string.Empty;
        }

        /// <summary>Sets the path of the current directory.</summary>        
        /// <param name="path">The path to set as the current directory path.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>        
        public override void SetCurrentDirectory(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "SetCurrentDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Deletes the specified directory.</summary> 
        /// <param name="path">The path to the directory to delete.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>        
        /// <remarks>SCP does not support deleting directories. <see cref="FileOperationException"/> exception is raised each time this method is used and does not validate the path.</remarks>
        public override void DeleteDirectory(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "DeleteDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the current directory.</summary>
        /// <returns>An array of type <see cref="IFileInfo"/> that contains information about the files and directories in the current directory.<br/> If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override IFileInfoCollection ListDirectory()
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the directory specified with path.</summary> 
        /// <param name="path">The directory to list files and directories within.<br/>The value can be <see langword="null"/> to specify the current directory.</param>
        /// <param name="searchCondition">An optional <see cref="SearchCondition"/> object used to search the files and directories.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        /// <returns>An array object that contains information about the files and directories in the current directory.<br/>If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.<br/>If no items match the searchPattern, this method returns an empty array.</returns>
        public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the directory specified with path.</summary>
        /// <param name="path">The directory to list files and directories within.<br/>The value can be <see langword="null"/> to specify the current directory.</param>        
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        /// <returns>An array object that contains information about the files and directories in the current directory.<br/>If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.<br/>If no items match the searchPattern, this method returns an empty array.</returns>
        public override IFileInfoCollection ListDirectory(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the directory specified with path.</summary> 
        /// <param name="path">The directory to list files and directories within.<br/>The value can be <see langword="null"/> to specify the current directory.</param>
        /// <param name="searchCondition">An optional <see cref="SearchCondition"/> object used to search the files and directories.</param>
        /// <param name="alwaysIncludeDirectories">If the value is <see langword="true"/> the results will contain always directories even if they do not match with <paramref name="searchCondition"/>.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        /// <returns>An array object that contains information about the files and directories in the current directory.<br/>If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.<br/>If no items match the searchPattern, this method returns an empty array.</returns>
        public override IFileInfoCollection ListDirectory(string path, SearchCondition searchCondition, bool alwaysIncludeDirectories)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the current directory.</summary>
        /// <param name="searchCondition">An optional <see cref="SearchCondition"/> object used to search the files and directories.</param>
        /// <returns>An array of type <see cref="IFileInfo"/> that contains information about the files and directories in the current directory.<br/> If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override IFileInfoCollection ListDirectory(SearchCondition searchCondition)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the files and directories in the current directory.</summary>
        /// <param name="searchCondition">An optional <see cref="SearchCondition"/> object used to search the files and directories.</param>
        /// <param name="alwaysIncludeDirectories">If the value is <see langword="true"/> the results will contain always directories even if they do not match with <paramref name="searchCondition"/>.</param>
        /// <returns>An array of type <see cref="IFileInfo"/> that contains information about the files and directories in the current directory.<br/> If no files or directories are located in the current directory, this method will return the <see cref="IFileInfoCollection.Empty"/>.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override IFileInfoCollection ListDirectory(SearchCondition searchCondition, bool alwaysIncludeDirectories)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the names of files and directories in the current directory.</summary>
        /// <returns>An array of type <see cref="String"/> that contains the names of the files and directories in the current directory. If no files or directories are located in the current directory, this method will return an empty array.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>        
        public override string[] ListName()
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListName"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the names of files and directories in the current directory or in a specified directory.</summary> 
        /// <param name="path">The directory to list files and directories within.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        /// <returns>An array of type <see cref="String"/> that contains the names of the files and directories in the current directory or in the specified directory. If no files or directories are located in the specified directory, this method will return an empty array.</returns>
        public override string[] ListName(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListName"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the raw listing of files and directories in the current directory.</summary>
        /// <returns>An array of type <see cref="String"/> that contains the name, size, file attributes, date creation, etc of the files and directories in the current directory. If no files or directories are located in the current directory, this method will return an empty array.</returns>        
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>  
        public override string[] ListRawName()
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListRawName"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the raw listing of files and directories in the the specified directory.</summary>
        /// <param name="path">The directory to list files and directories within.</param> 
        /// <returns>An array of type <see cref="String"/> that contains the name, size, file attributes, date creation, etc of the files and directories in the current directory. If no files or directories are located in the current directory, this method will return an empty array.</returns>        
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>  
        public override string[] ListRawName(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "ListRawName"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Deletes directories and subdirectories with the specified search conditions and specifies whether a recursive operation should be performed.</summary>
        /// <param name="path">The directory to delete.</param>
        /// <param name="recursive">If the value is <see langword="true"/>, the method  will delete the subdirectories on <paramref name="path"/> path directory.</param>
        /// <param name="deleteEmptyDirectory">If the value is <see langword="true"/>, the method will delete all empty directories.</param>        
        /// <param name="searchCondition">An optional <see cref="SearchCondition"/> object used to search the files and directories.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>  
        public override void DeleteDirectory(string path, bool recursive, bool deleteEmptyDirectory, SearchCondition searchCondition)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "DeleteDirectory"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Determines whether the given path refers to an existing directory on the disk.</summary>
        /// <param name="directoryPath">The path to test.</param>
        /// <returns>Always <see langword="false"/>, as SCP cannot determine whether a directory exists.</returns>
        public override bool DirectoryExists(string directoryPath)
        {
            return false;
        }

        /// <summary>Renames a file or directory to a new name on the current directory.</summary>
        /// <param name="path">The file or directory to move.</param>
        /// <param name="newPath">The path to the new location for <paramref name="path"/>. If <paramref name="path"/> is a file, then <paramref name="newPath"/>  must also be a file.  If <paramref name="path"/> is a directory, then <paramref name="newPath"/> must also be a directory.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override void Rename(string path, string newPath)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "Rename"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Deletes a file on remote server.</summary> 
        /// <param name="path">A relative or absolute path of the file on remote server.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override void DeleteFile(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "DeleteFile"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Determines whether the specified file exists.</summary>
        /// <param name="filePath">The file to check.</param>
        /// <returns>Always <see langword="false"/>, as SCP cannot determine whether a file exists.</returns>
        public override bool FileExists(string filePath)
        {
            return false;
        }

        /// <summary>Gets information about an individual file or directory.</summary>
        /// <param name="path">A path to a file or directory.</param>
        /// <returns>An <see cref="IFileInfo"/> object.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override IFileInfo GetFileInfo(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "GetFileInfo"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Sets the date and time the specified file or directory was last written to.</summary>        
        /// <param name="path">An absolute path to the file or directory for which to set the date and time information.</param>
        /// <param name="lastWriteTime">The date and time to set the date and time information to.</param>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override void SetLastWriteTime(string path, DateTime lastWriteTime)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "SetLastWriteTime"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the size of the specified file.</summary>        
        /// <param name="filePath">A relative or absolute path to the file on remote server.</param>        
        /// <returns>The size of the file, in bytes.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override long GetFileLength(string filePath)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "GetFileLength"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Returns the date and time the specified file or directory was last written to.</summary>        
        /// <param name="path">A relative or absolute path to the file or directory on remote server.</param>        
        /// <returns>The date and time the specified file or directory was last written to.</returns>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override DateTime GetLastWriteTime(string path)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "GetLastWriteTime"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Gets a value indicating the directory separator character(s) used by the target file system.</summary>
        /// <value>An <see cref="Array"/> of <see cref="Char"/> values representing the directory separator character(s) used by the target file system. The value is always an items of chars.</value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override char[] DirectorySeparators
        {
            get
            {
                return FileSystemPath.WindowsDirectorySeparators;
            }
        }

        /// <summary>Gets an array containing the characters that are not allowed in remote file paths.</summary>
        /// <value>An array containing the characters that are not allowed in remote file paths.</value>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override char[] InvalidPathChars
        {
            get
            {
                return FileSystemPath.InvalidRemotePathChars;
            }
        }

        /// <summary>Changes a path to remote server path format.</summary>        
        /// <param name="path">The path to format.</param>
        /// <returns>A <see cref="String"/> that contains formatted path.</returns>
        public override string NormalizePath(string path)
        {
            return FileSystemPath.NormalizePath(path);
        }

        /// <summary>Gets a value indicating whether the file content can be written to the file system.</summary>
        /// <returns>An enumerated value indicating whether the file content can be written to the file system. The value of this property is always <see cref="CanGetStreamResult.TrueForFile"/>.</returns>
        /// <remarks>You can write the data on remote host with <see cref="UploadFile(Stream,string)"/> method.</remarks>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override CanGetStreamResult CanGetStreamForWriting
        {
            get
            {
                return CanGetStreamResult.TrueForFile;
            }
        }

        /// <summary>Gets a value indicating whether the file content can be read from the file system.</summary>
        /// <returns>An enumerated value indicating whether the file content can be read from the file system. The value of this property is always <see cref="CanGetStreamResult.TrueForFile"/>.</returns>
        /// <remarks>You can read the data from remote host with <see cref="DownloadFile(string,string)"/> method.</remarks>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override CanGetStreamResult CanGetStreamForReading
        {
            get
            {
                return CanGetStreamResult.TrueForFile;
            }
        }

        /// <summary>Creates a new instance of <see cref="IFileInfo"/> implementation.</summary>        
        /// <param name="path">A path to the file or directory. <b>Please do not pass absolute local path!</b></param>
        /// <param name="attrs">A <see cref="FileAttributes"/> value that represents the file or directory attributes to be set into <see cref="IFileInfo.Attributes"/> attribute.</param>
        /// <param name="size">Length of the file in bytes.<br/>The value should be -1 when <paramref name="attrs"/> represents a directory.</param>
        /// <param name="lastWriteTime">The created <see cref="IFileInfo"/> instance <see cref="IFileInfo.LastWriteTime"/> attribute will contain this value converted to local time.
        /// <br/>This value must not be expressed in local time.</param>
        /// <returns>A created <see cref="IFileInfo"/> object with specified properties.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <see langword="null"/>.</exception>
        /// <exception cref="ArgumentException"><paramref name="path"/> has invalid characters or is <see langword="null"/> or its length is zero.</exception>
        public override IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime)
        {
            return new ScpFileInfo(this, path, attrs, size, lastWriteTime);
        }

        /// <summary>Checks whether a specified path is valid.</summary>        
        /// <param name="path">An absolute path to the file or directory. The format of the path depends on the file system.</param>
        /// <param name="paramName">The name of parameter that contains invalid value.</param>        
        /// <exception cref="ArgumentException"><paramref name="path"/> is <see langword="null"/> or its length is zero or <paramref name="path"/> contains invalid characters.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <see langword="null"/>.</exception>
        /// <exception cref="NotSupportedException">The path is not absolute or the path is not compatible with local file system or file system does not support absolute paths.</exception>
        public override void ValidatePath(string path, string paramName)
        {
            FileSystemPath.ValidateRemotePath(path, paramName);
        }

        /// <summary>Checks whether a specified path is valid and may be empty.</summary>        
        /// <param name="path">An absolute path to the file or directory. The format of the path depends on the file system.</param>
        /// <param name="paramName">The name of parameter that contains invalid value.</param>        
        /// <exception cref="ArgumentException"><paramref name="path"/> is <see langword="null"/> or its length is zero or <paramref name="path"/> contains invalid characters.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <see langword="null"/>.</exception>
        /// <exception cref="NotSupportedException">The path is not absolute or the path is not compatible with local file system or file system does not support absolute paths.</exception>
        public override void ValidatePathCanBeEmpty(string path, string paramName)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(path, paramName);
        }

        /// <summary>Combines two path to one full path including directories.</summary>        
        /// <param name="path1">A path.</param>
        /// <param name="path2">A path.</param>        
        /// <returns>Combined paths in one formatted path.</returns>
        /// <exception cref="ArgumentNullException"><paramref name="path1"/> is <see langword="null"/>.<br/>-or-<br/> <paramref name="path2"/> is <see langword="null"/>.</exception>
        public override string CombinePath(string path1, string path2)
        {
            return FileSystemPath.Combine(path1, path2);
        }

        /// <summary>Returns the directory name of the specified path.</summary>
        /// <param name="path">The path of a file or directory.</param>        
        /// <returns>Directory name of the specified path. If path is a file, the return value is a path to the directory where the file is  stored.<br/>
        /// If path is a directory, the return value is a path to the parent directory of  the specified path.<br/>
        /// If the specified path does not contain directory information, the empty string is returned.
        /// </returns>
        /// <exception cref="ArgumentException"><paramref name="path"/> is <see langword="null"/> or its length is zero or <paramref name="path"/> contains invalid characters.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <see langword="null"/>.</exception>
        public override string GetDirectoryName(string path)
        {
            return FileSystemPath.GetRemoteDirectoryName(path);
        }

        /// <summary>Returns the file name of the specified path.</summary>
        /// <param name="path">The path of the file.</param>        
        /// <returns>Returns a file name without directories.</returns>
        /// <exception cref="ArgumentException"><paramref name="path"/> is <see langword="null"/> or its length is zero or <paramref name="path"/> contains invalid characters.</exception>
        /// <exception cref="ArgumentNullException"><paramref name="path"/> is <see langword="null"/>.</exception>
        public override string GetFileName(string path)
        {
            return FileSystemPath.GetRemoteFileName(path);
        }

        /// <summary>Gets a value indicating whether the specified path is rooted.</summary>
        /// <param name="path">The path.</param>        
        /// <returns><see langword="true"/> when the path contains absolute path; otherwise, <see langword="false"/>.</returns>
        public override bool IsPathRooted(string path)
        {
            return FileSystemPath.IsPathRooted(path);
        }

        /// <summary>Uploads the data of the source stream to the specified remote file.</summary>
        public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, long sourceOffset, IFileInfo destinationFile, long destinationOffset, long length)
        {
            return UploadFileInternal(null, destinationFile.FullName, (FileSystem)sourceFileSystem, sourceFile != null ? sourceFile.FullName : null, source, length, sourceOffset, false);
        }

        /// <summary>Uploads the data of the source stream to the specified remote file.</summary>
        public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, IFileInfo destinationFile)
        {
            return UploadFileInternal(null, destinationFile.FullName, (FileSystem)sourceFileSystem, sourceFile != null ? sourceFile.FullName : null, source, -1, 0, false);
        }

        /// <summary>Downloads the specified remote file to the destination stream.</summary>
        public override long TransferDataFromFileToStream(IFileInfo sourceFile, long sourceOffset, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, long length)
        {
            return DownloadFileInternal(null, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile != null ? destinationFile.FullName : null, destinationStream, sourceOffset, false);
        }

        /// <summary>Downloads the specified remote file to the destination stream.</summary>
        protected internal override long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, bool forComparison, long offset)
        {
            return DownloadFileInternal(null, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile != null ? destinationFile.FullName : null, destinationStream, 0, false);
        }

        /// <summary>Gets a stream for writing to the specified file.</summary>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override Stream GetStreamForWriting(string filePath, long offset)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "GetStreamForWriting"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Gets a stream for reading from the specified file.</summary>
        /// <exception cref="FileOperationException">File system does not support the operation.</exception>
        public override Stream GetStreamForReading(string filePath, long offset)
        {
            throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "GetStreamForReading"), FileOperationExceptionStatus.OperationNotSupported);
        }

        /// <summary>Gets the features supported by this file system.</summary>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override FileSystemFeatures FileSystemFeatures
        {
            get
            {
                return FileSystemFeatures.Upload | FileSystemFeatures.Download;
            }
        }

        /// <summary>Gets a value indicating whether the current directory is changed before listing. Always <see langword="false"/>.</summary>
        /// <exception cref="FileOperationException">Setting the value is not supported.</exception>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override bool ChangeDirectoryBeforeListing
        {
            get
            {
                return false;
            }
            set
            {
                throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "Change directory"), FileOperationExceptionStatus.NotSupported);
            }
        }

        /// <summary>Gets a value indicating whether the current directory is changed before a file operation. Always <see langword="false"/>.</summary>
        /// <exception cref="FileOperationException">Setting the value is not supported.</exception>
        [Browsable(false)]
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override bool ChangeDirectoryBeforeFileOperation
        {
            get
            {
                return false;
            }
            set
            {
                throw new FileOperationException(string.Format("The '{0}' operation is not supported.", "Change directory"), FileOperationExceptionStatus.NotSupported);
            }
        }

        /// <summary>Creates a new Scp object with the settings of this instance.</summary>
        /// <returns>The new Scp object.</returns>
        public override IFileSystem Clone()
        {
            Scp scp = new Scp();
            CopyMembersToOtherSystem(scp);
            scp._authParams = _authParams;
            scp._userName = _userName;
            scp._serverName = _serverName;
            scp._port = _port;
            scp._connParams = _connParams;
            scp._downloadBufferSize = _downloadBufferSize;
            scp._encoding = _encoding;
            scp._factory = _factory;
            scp._timeout = _timeout;
            scp._uploadBlockSize = _uploadBlockSize;
            scp.CommandResponse = CommandResponse;
            scp.HostKeyVerifying = HostKeyVerifying;
            scp.PasswordChangeRequest = PasswordChangeRequest;
            return scp;
        }
    }
}
