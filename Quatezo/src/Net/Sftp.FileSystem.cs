using System;
using System.IO;
using System.ComponentModel;
using System.Text;
using System.Net;
using System.Reflection;
using System.Runtime.CompilerServices;
using Quatezo.IO;
using Exception = System.Exception;

namespace Quatezo.Net
{
    /// <summary>
    /// Sftp provides Secure file access to remote file systems over an SSH channel.
    /// </summary>
    public partial class Sftp : Quatezo.IO.FileSystem, IRemoteFileSystem, IDisposable
    {
        /// <summary>
        /// Gets or sets a state object. This property is useful to identify async requests.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public object StateObject
        {
            get
            {
                return _stateObject;
            }
            set
            {
                _stateObject = value;
            }
        }

        /// <summary>
        /// Gets or sets the encoding used for strings.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public Encoding Encoding
        {
            get
            {
                return _encoding;
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }

                if (_encoding != value)
                {
                    _encoding = value;
                    if (_ftp != null)
                    {
                        _ftp.Encoding = value;
                    }
                }
            }
        }

        /// <summary>
        /// Gets the local end point used to make the connection to the server.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public EndPoint LocalEndPoint
        {
            get
            {
                lock (_sync)
                {
                    if (_session == null)
                    {
                        throw new InvalidOperationException("Not connected to the server.");
                    }

                    return _session.Socket.LocalEndPoint;
                }
            }
        }

        /// <summary>
        /// Gets or sets <see cref="WebProxyEx"/> used to make connection to the remote server.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public WebProxyEx Proxy
        {
            get
            {
                lock (_sync)
                {
                    if (_factory == null)
                    {
                        _factory = new WebProxyEx();
                    }

                    return _factory as WebProxyEx;
                }
            }
            set
            {
                if (value == null)
                {
                    throw new ArgumentNullException("value");
                }
                
                lock (_sync)
                {
                    _factory = value;
                }
            }
        }

        /// <summary>
        /// Gets the remote end point of this connection.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public EndPoint RemoteEndPoint
        {
            get
            {
                lock (_sync)
                {
                    if (_session == null)
                    {
                        throw new InvalidOperationException("Not connected to the server.");
                    }

                    return _session.Socket.RemoteEndPoint;
                }
            }
        }

        /// <summary>
        /// Gets or sets <see cref="RemoteServerOs"/> which specified remote server type.
        /// </summary>
        [Description("Specifies the server type.")]
        [Category("Behavior")]
        [DefaultValue(RemoteServerOs.Unix)]
        public RemoteServerOs ServerOs
        {
            get
            {
                return _serverType;
            }
            set
            {
                if (Enum.IsDefined(typeof(RemoteServerOs), value))
                {
                    _serverType = value;
                }
                else
                {
                    throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
                }
            }
        }

        /// <summary>
        /// Gets the current state of the <see cref="Sftp"/>.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public RemoteFileSystemState State
        {
            get
            {
                return _state;
            }
        }

        /// <summary>
        /// Gets a value indicating whether this <see cref="Sftp"/> is busy transferring a file.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsBusy
        {
            get
            {
                return (_state != RemoteFileSystemState.Ready 
                    && _state != RemoteFileSystemState.Closed 
                    && _state != RemoteFileSystemState.Uninitialized);
            }
        }
        
        /// <summary>
        /// Gets a value indicating whether the <see cref="Sftp"/> is connected to a server.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public bool IsConnected
        {
            get
            {
                return this._connected;
            }
        }
        
        /// <summary>
        /// Gets or sets the length of time in milliseconds before a Connect, Send, SendFile or Receive method times out and throws a <see cref="SshException"/>.
        /// </summary>
        [Description("Specifies the length of time before the operation times out.")]
        [DefaultValue(60000)]
        [Category("Behavior")]
        public int Timeout
        {
            get
            {
                if (_timeout == int.MaxValue)
                {
                    return -1;
                }

                return _timeout;
            }
            set
            {
                if (value < -1)
                {
                    throw new ArgumentOutOfRangeException("value", value, "Timeout is out of range of valid values.");
                }
                if (value < 1)
                {
                    value = int.MaxValue;
                }
                else if (value < 1000)
                {
                    value = 1000;
                }

                lock (_sync)
                {
                    _timeout = value;
                    if (_session != null)
                    {
                        _session.Timeout = value;
                    }
                    if (_ftp != null)
                    {
                        _ftp.Timeout = value;
                    }
                    if (_socket != null)
                    {
                        _socket.Timeout = value;
                    }
                }
            }
        }

        /// <summary>
        /// Specifies the data transfer mode.
        /// </summary>
        [DefaultValue(SftpTransferMode.Binary)]
        [Description("Specifies the data transfer mode.")]
        [Category("Transfer")]
        public SftpTransferMode TransferMode
        {
            get
            {
                return _transferMode;
            }
            set
            {
                if (value == SftpTransferMode.Binary || value == SftpTransferMode.Ascii)
                {
                    _transferMode = value;
                }
                else
                {
                    throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
                }
            }
        }
        
        /// <summary>
        /// Gets the FQDN or IP for the server this <see cref="Sftp"/> is connected or connecting to.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string Server
        {
            get
            {
                return _serverName;
            }
        }
        
        /// <summary>
        /// Gets the port number for the server this <see cref="Sftp"/> is connected or connecting to.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public int Port
        {
            get
            {
                return _port;
            }
        }
        
        /// <summary>
        /// Gets the account name on the remote server.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public string UserName
        {
            get
            {
                return _userName;
            }
        }

        /// <summary>
        /// Specifies threads used for uploading file.
        /// </summary>
        [DefaultValue(4), Description("Specifies the number of concurrent threads used for uploading file. Use this and the property UploadBlockSize properly will speed up uploading files."), Category("Transfer")]
        public int UploadBlocks
        {
            get
            {
                return _uploadBlocks;
            }
            set
            {
                if (value <= 0 || value >= 100)
                {
                    throw new ArgumentOutOfRangeException("value", value, "The number of threads is out of range of valid values.");
                }

                lock (_sync)
                {
                    _uploadBlocks = value;
                }
            }
        }
        
        /// <summary>
        /// Specifies upload buffer size.
        /// </summary>
        [DefaultValue(28672), Category("Transfer"), Description("Specifies the upload buffer size. Use this and the property UploadBlocks properly will speed up uploading files.")]
        public int UploadBlockSize
        {
            get
            {
                return _uploadBlockSize;
            }
            set
            {
                if (value <= 0 || value >= int.MaxValue - 1)
                {
                    throw new ArgumentOutOfRangeException("value", value, "Buffer size is out of range of valid values.");
                }

                lock (_sync)
                {
                    _uploadBlockSize = value;
                }
            }
        }

        /// <summary>
        /// Specifies threads used for downloading file.
        /// </summary>
        [DefaultValue(4), Description("Specifies the number of concurrent threads used for downloading file. Use this and the property DownloadBlockSize properly will speed up downloading files."), Category("Transfer")]
        public int DownloadBlocks
        {
            get
            {
                return _downloadBlocks;
            }
            set
            {
                if (value <= 0 || value >= 5)
                {
                    throw new ArgumentOutOfRangeException("value", value, "The number of threads is out of range of valid values.");
                }

                lock (_sync)
                {
                    _downloadBlocks = value;
                }
            }
        }

        /// <summary>
        /// Specifies download buffer size.
        /// </summary>
        [DefaultValue(28672), Category("Transfer"), Description("Specifies the download buffer size.")]
        public int DownloadBlockSize
        {
            get
            {
                return _downloadBlockSize;
            }
            set
            {
                if (value <= 0 || value >= int.MaxValue - 1)
                {
                    throw new ArgumentOutOfRangeException("value", value, "Buffer size is out of range of valid values.");
                }

                lock (_sync)
                {
                    _downloadBlockSize = value;
                }
            }
        }

        /// <summary>
        /// Indicates whether to enable SFTP version 4 features.
        /// </summary>
        [Description("Indicates whether to enable SFTP version 4 features."), DefaultValue(true), Category("Behavior")]
        public bool EnableSftp4
        {
            get
            {
                return _enableSftp4;
            }
            set
            {
                if (_connected)
                {
                    throw new ArgumentException("This property should be set before connecting to the SFTP server.");
                }
                else
                {
                    _enableSftp4 = value;
                }
            }
        }

        /// <summary>
        /// Indicates whether to enable data transfer compression.
        /// </summary>
        [DefaultValue(false), Category("Transfer"), Description("Indicates whether to enable data transfer compression if the server supports.")]
        public bool EnableCompression
        {
            get
            {
                return _enableCompression;
            }
            set
            {
                if (_connected)
                {
                    throw new ArgumentException("This property should be set before connecting to the SFTP server.");
                }
                else
                {
                    _enableCompression = value;
                }
            }
        }
        
        /// <summary>
        /// Gets or sets the encryption algorithm the client is allow to use.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public SshEncryption AllowedEncryptionAlgorithms
        {
            get
            {
                return this._cipher;
            }
            set
            {
                if (value == 0)
                {
                    throw new ArgumentException("Missing algorithm.", "value");
                }

                this._cipher = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the host key algorithms the client is allow to use.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public SshHostKeyAlgorithm AllowedHostKeyAlgorithms
        {
            get
            {
                return _hostKey;
            }
            set
            {
                if (value == 0)
                {
                    throw new ArgumentException("Missing algorithm.", "value");
                }

                _hostKey = value;
            }
        }
        
        /// <summary>
        /// Gets or sets the key exchange algorithms the client is allow to use.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public KeyExchangeAlgorithm AllowedKeyExchangeAlgorithms
        {
            get
            {
                return _kex;
            }
            set
            {
                if (value == 0)
                {
                    throw new ArgumentException("Missing algorithm.", "value");
                }

                _kex = value;
            }
        }

        /// <summary>
        /// Gets or sets the message authentication code algorithm the client is allow to use.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public SshMacAlgorithm AllowedMacAlgorithms
        {
            get
            {
                return this._mac;
            }
            set
            {
                if (value == 0)
                {
                    throw new ArgumentException("Missing algorithm.", "value");
                }

                this._mac = value;
            }
        }

        /// <summary></summary>
        protected internal override void SetProgressInfo(object id, int eventTime, long bytesPerSecond, long bytesTransferredSinceLastEvent)
        {
            foreach (AbortSignal signal in _transfers)
            {
                if (id == signal.State)
                {
                    signal.EventTime = eventTime;
                    signal.BytesPerSecond = bytesPerSecond;
                    signal.BytesTransferredSinceLastEvent = bytesTransferredSinceLastEvent;
                }
            }
        }

        /// <summary></summary>
        protected internal override void GetProgressInfo(object id, out int eventTime, out long bytesPerSecond, out long bytesTransferredSinceLastEvent)
        {
            foreach (AbortSignal signal in _transfers)
            {
                if (id == signal.State)
                {
                    eventTime = signal.EventTime;
                    bytesPerSecond = signal.BytesPerSecond;
                    bytesTransferredSinceLastEvent = signal.BytesTransferredSinceLastEvent;
                    return;
                }
            }

            eventTime = 0;
            bytesPerSecond = 0;
            bytesTransferredSinceLastEvent = 0;
        }

        /// <summary>
        /// Returns the connection parameters for <see cref="Sftp.Connect"/> method.
        /// </summary>
        /// <returns></returns>
        public object[] GetConnectionParameters()
        {
            return _connParams;
        }

        /// <summary>
        /// Returns the authentication parameters for <see cref="Sftp.Authenticate"/> method.
        /// </summary>
        /// <returns></returns>
        public object[] GetAuthenticationParameters()
        {
            return _authParams;
        }

        #region IFileSystem Members

        #region Basic methods

        /// <summary>
        /// Gets a list of directory separators that are supported by the file system. The first one is used by default.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public override char[] DirectorySeparators
        {
            get
            {
                return FileSystemPath.WindowsDirectorySeparators;
            }
        }


        /// <summary>
        /// Gets an array contains characters that are not allowed to be used as a file system path.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override char[] InvalidPathChars
        {
            get
            {
                return FileSystemPath.InvalidRemotePathChars;
            }
        }

        /// <summary>
        /// Changes relative path steps (../ and ./) to absolute path, and also normalize directory separators.
        /// </summary>
        public override string NormalizePath(string path)
        {
            return FileSystemPath.NormalizePath(path);
        }

        /// <summary>
        /// Indicates whether this file system supports returning a Stream object that can be used for writing to a file.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public override CanGetStreamResult CanGetStreamForWriting
        {
            get { return CanGetStreamResult.CanBeTrueWhenTransfering; }
        }

        /// <summary>
        /// Indicates whether this file system supports returning a Stream object that can be used for reading from a file.
        /// </summary>
        [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
        public override CanGetStreamResult CanGetStreamForReading
        {
            get { return CanGetStreamResult.CanBeTrueWhenTransfering; }
        }

        /// <summary>
        /// Creates a IFileInfo object from specified parameters. The memory measure is byte.
        /// </summary>
        public override IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime)
        {
            uint mode = 0;
            if ((attrs & FileAttributes.Directory) != 0)
            {
                mode |= (uint)SftpFileType.Directory;
            }

            SftpFileAttributes fileAttrs = new SftpFileAttributes(mode);
            fileAttrs.LastWriteTime = lastWriteTime;
            fileAttrs.Size = size;
            
            return new SftpFileInfo(this, path, GetFileName(path), fileAttrs);
        }

        /// <summary>
        /// Determines whether the given path is a valid remote path. An exception will be thrown if the remote path doesn't meet the requirements.
        /// </summary>
        public override void ValidatePath(string path, string paramName)
        {
            FileSystemPath.ValidateRemotePath(path, paramName);
        }

        /// <summary>
        /// Determines whether the given path can be empty. An exception will be thrown if the remote path doesn't meet the requirements.
        /// </summary>
        public override void ValidatePathCanBeEmpty(string path, string paramName)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(path, paramName);
        }

        /// <summary>
        /// Combines two paths to one path.
        /// </summary>
        public override string CombinePath(string path1, string path2)
        {
            return FileSystemPath.Combine(path1, path2);
        }

        /// <summary>
        /// Gets the directory portion of the specified file path.
        /// </summary>
        public override string GetDirectoryName(string path)
        {
            return FileSystemPath.GetRemoteDirectoryName(path);
        }

        /// <summary>
        /// Gets the file portion of the specified file path.
        /// </summary>
        public override string GetFileName(string path)
        {
            return FileSystemPath.GetRemoteFileName(path);
        }

        /// <summary>
        /// Gets a value indicating whether a file is using root-based path (it contains the root directory, i.e. it does not expand the path).
        /// </summary>
        public override bool IsPathRooted(string path)
        {
            return FileSystemPath.IsPathRooted(path);
        }

        #endregion

        #region File transferring

        /// <summary>
        /// Transfers data from a Stream to a file.
        /// </summary>
        public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, long sourceOffset, IFileInfo destinationFile, long destinationOffset, long length)
        {
            return UploadFileInternal(destinationOffset == 0 ? RemoteFileOpenMode.Truncate : RemoteFileOpenMode.Default, null, destinationFile.FullName, 
                (FileSystem)sourceFileSystem, sourceFile == null ? null : sourceFile.FullName, source, destinationOffset, sourceOffset, length, false);
        }

        /// <summary>
        /// Transfers data from a Stream to a file.
        /// </summary>
        public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, IFileInfo destinationFile)
        {
            return UploadFileInternal(RemoteFileOpenMode.Truncate, null, destinationFile.FullName,
                (FileSystem)sourceFileSystem, sourceFile == null ? null : sourceFile.FullName, source, 0, 0, -1, false);
        }

        /// <summary>
        /// Transfers data from a file to a Stream.
        /// </summary>
        public override long TransferDataFromFileToStream(IFileInfo sourceFile, long sourceOffset, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, long length)
        {
            return DownloadFileInternal(null, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile == null ? null : destinationFile.FullName, 
                destinationStream, sourceOffset, length, false, false);
        }

        /// <summary>
        /// Transfers data from a file to a Stream. This method is used by the file comparison method.
        /// </summary>
        protected internal override long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, bool forComparison, long offset)
        {
            return DownloadFileInternal(null, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile == null ? null : destinationFile.FullName, 
                destinationStream, offset, -1, false, forComparison);
        }

        #endregion

        #region Support direct reading and writing of a file

        /// <summary>
        /// Opens or Creates a file for writing.
        /// </summary>
        public override Stream GetStreamForWriting(string filePath, long offset)
        {
            if (offset != 0)
            {
                throw new NotSupportedException("Seeking is not supported.");
            }

            return GetUploadStream(filePath);
        }

        /// <summary>
        /// Opens a stream to read data from a file.
        /// </summary>
        public override Stream GetStreamForReading(string filePath, long offset)
        {
            if (offset != 0)
            {
                throw new NotSupportedException("Seeking is not supported.");
            }

            return GetDownloadStream(filePath);
        }

        #endregion

        #region FileSystemFeatures

        /// <summary>
        /// Gets a value indicating the supported features of the file system.
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public override FileSystemFeatures FileSystemFeatures
        {
            get
            {
                return FileSystemFeatures.AllMethod;
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether changes directory before listing files. (Setting this property is not supported.)
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public override bool ChangeDirectoryBeforeListing
        {
            get
            {
                return false;
            }
            set
            {
                throw new FileOperationException("The '{0}' operation is not supported.", FileOperationExceptionStatus.MethodNotImplemented);
            }
        }

        /// <summary>
        /// Gets or sets a value indicating whether changes directory before following file operations, such as getting file's info, rename file, delete file, setting file attributes, and transfer file. (Setting this property is not supported.)
        /// </summary>
        [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
        public override bool ChangeDirectoryBeforeFileOperation
        {
            get
            {
                return false;
            }
            set
            {
                throw new FileOperationException("The '{0}' operation is not supported.", FileOperationExceptionStatus.MethodNotImplemented);
            }
        }
        
        #endregion

        /// <summary>
        /// Returns a new Sftp object that initially has the same property values as this instance. This method is useful for making multiple concurrent connections to one server.
        /// </summary>
        public override IFileSystem Clone()
        {
            Sftp clone = new Sftp();
            CopyMembersToOtherSystem(clone);
            clone._authParams = _authParams;
            clone._userName = _userName;
            clone._serverName = _serverName;
            clone._port = _port;
            clone._connParams = _connParams;
            clone._downloadBlockSize = _downloadBlockSize;
            clone._downloadBlocks = _downloadBlocks;
            clone._enableSftp4 = _enableSftp4;
            clone._encoding = _encoding;
            clone._factory = _factory;
            clone._serverType = _serverType;
            clone._timeout = _timeout;
            clone._transferMode = _transferMode;
            clone._uploadBlockSize = _uploadBlockSize;
            clone._uploadBlocks = _uploadBlocks;
            clone._commandResponse = _commandResponse;
            clone._hostKeyVerifying = _hostKeyVerifying;
            clone._passwordChangeRequest = _passwordChangeRequest;
            return clone;
        }

        /// <summary>
        /// Creates a directory containing in the specified path. Any non-existing directory along the path will be created too.
        /// </summary>
        protected override void EnsuresDirectoryCreated(string directoryPath)
        {
            if (directoryPath == _currentPath)
            {
                return;
            }

            base.EnsuresDirectoryCreated(directoryPath);
        }

        #endregion

        #region Additional methods

        /// <summary></summary>
        public void SetMultipleFilesAttributes(string remotePath, SftpFileAttributes attributes, bool recursive)
        {
            SetMultipleFilesAttributes(remotePath, attributes, recursive, (SearchCondition)null);
        }

        /// <summary></summary>
        public void SetMultipleFilesAttributes(string remotePath, SftpFileAttributes attributes, bool recursive, string searchPattern)
        {
            SetMultipleFilesAttributes(remotePath, attributes, recursive, searchPattern == null ? null : new NameSearchCondition(searchPattern));
        }

        /// <summary></summary>
        public void SetMultipleFilesAttributes(string remotePath, SftpFileAttributes attributes, bool recursive, SearchCondition searchCondition)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");

            BeginLoop();
            try
            {
                SetMultipleFilesAttributesInt(remotePath, attributes, recursive, searchCondition);
                if (searchCondition == null && remotePath != "/")
                {
                    SetFileAttributes(remotePath, attributes);
                }
            }
            finally
            {
                EndLoop();
            }
        }

        /// <summary></summary>
        private void SetMultipleFilesAttributesInt(string remotePath, SftpFileAttributes permissions, bool recursive, SearchCondition searchCondition)
        {
            IFileInfoCollection col = ListDirectory(remotePath, searchCondition, recursive);
            string nextPath;
            foreach (SftpFileInfo fileInfo in col)
            {
                CheckForCancelation();
                nextPath = FileSystemPath.Combine(remotePath, fileInfo.Name);
                if (fileInfo.IsFile)
                {
                    SetFileAttributes(nextPath, permissions);
                }
                else if (recursive && fileInfo.IsDirectory)
                {
                    SetMultipleFilesAttributesInt(nextPath, permissions, true, searchCondition);
                    SetFileAttributes(nextPath, permissions);
                }
            }
        }

        /// <summary>
        /// Occurs after a BeginSetMultipleFilesAttributes call has been completed.
        /// </summary>
        [Description("Occurs after a BeginSetMultipleFilesAttributes call has been completed.")]
        public event EventHandler<AsyncMethodCompletedEventArgs> SetMultipleFilesAttributesCompleted
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { _setMultipleFilesAttributesCompleted += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { _setMultipleFilesAttributesCompleted -= value; }
        }

        /// <summary></summary>
        protected virtual void OnSetMultipleFilesAttributesCompleted(IAsyncResult asyncResult)
        {
            if (_setMultipleFilesAttributesCompleted == null)
            {
                return;
            }

            if (SynchronizingObject != null)
            {
                SynchronizingObject.BeginInvoke(_setMultipleFilesAttributesCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
            }
            else
            {
                _setMultipleFilesAttributesCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
            }
        }

        #region Async methods

        /// <summary></summary>
        public IAsyncResult BeginSetMultipleFilesAttributes(string remotePath, SftpFileAttributes permissions, bool recursive, SearchCondition searchConditions, AsyncCallback callback, object state)
        {
            FileSystemPath.ValidateRemotePathCanBeEmpty(remotePath, "remotePath");
            return BeginAsync(callback, state, SftpClientMethodList.SetMultipleFilesAttributes,
                remotePath, permissions, recursive, searchConditions);
        }

        /// <summary></summary>
        public IAsyncResult BeginSetMultipleFilesAttributes(string remotePath, SftpFileAttributes permissions, bool recursive, SearchCondition searchConditions, object state)
        {
            return BeginSetMultipleFilesAttributes(remotePath, permissions, recursive, searchConditions, OnSetMultipleFilesAttributesCompleted, state);
        }

        /// <summary></summary>
        public IAsyncResult BeginSetMultipleFilesAttributes(string remotePath, SftpFileAttributes permissions, bool recursive, SearchCondition searchConditions)
        {
            return BeginSetMultipleFilesAttributes(remotePath, permissions, recursive, searchConditions, OnSetMultipleFilesAttributesCompleted, null);
        }
        
        /// <summary></summary>
        public void EndSetMultipleFilesAttributes(IAsyncResult asyncResult)
        {
            EndAsync(asyncResult, SftpClientMethodList.SetMultipleFilesAttributes);
        }

        #endregion

        #region Resuming file transfer

        /// <summary>
        /// Resuming uploading a local file.
        /// </summary>
        /// <param name="sourceStream">The source data stream</param>
        /// <param name="remotePath">the remote path to be created</param>
        /// <returns>Size of the file transferred, -1 if it fails</returns>
        /// <exception cref="System.ArgumentNullException"><paramref name="sourceStream"/> is null.</exception>
        /// <exception cref="Quatezo.Net.SftpException"></exception>
        /// <exception cref="System.NotSupportedException"></exception>
        /// <remarks>
        /// If the destination file does not exist, the whole file will be uploaded.
        /// <para>NOTE: It is required that the local and remote file has same content.</para>
        /// </remarks>
        public long ResumeUploadFile(Stream sourceStream, string remotePath)
        {
            if (sourceStream == null)
            {
                throw new ArgumentNullException("sourceStream");
            }

            long remoteFileSize = 0;
            bool fileExists;
            try
            {
                remoteFileSize = GetFileLength(remotePath);
                fileExists = true;
            }
            catch (SftpException e)
            {
                if (e.Code != SftpErrorCode.NoSuchFile)
                {
                    throw;
                }

                fileExists = false;
            }

            long fileSize = sourceStream.Length;
            if (fileExists)
            {
                // the file exists, compares size and returns if sizes are equal
                if (fileSize == remoteFileSize)
                {
                    return 0;
                }
                else if (fileSize < remoteFileSize)
                {
                    // remote file size is bigger than local file size, possibly the files are different
                    return -1;
                }
            }

            return UploadFile(sourceStream, remotePath, remoteFileSize, -1);
        }

        /// <summary>
        /// Resuming uploading file to the remote host.
        /// </summary>
        /// <param name="localPath">Local path of file to upload, include filename.</param>
        /// <param name="remotePath">Remote path of file to upload.</param>
        /// <returns>Size of the file transferred, -1 if it fails</returns>
        /// <exception cref="System.ArgumentNullException"><paramref name="localPath"/> is null.</exception>
        /// <exception cref="System.ArgumentException"><paramref name="localPath"/> is not valid.</exception>
        /// <exception cref="System.IO.IOException"><paramref name="localPath"/> contains one or more characters that are not allowed in a filename.</exception>
        /// <exception cref="System.IO.FileNotFoundException">The file specified by <paramref name="localPath"/> does not exist.</exception>
        /// <exception cref="Quatezo.IO.FileOperationException">Remote path is not valid.</exception>
        /// <exception cref="Quatezo.Net.SftpException"></exception>
        /// <exception cref="System.NotSupportedException"></exception>
        /// <remarks>
        /// If the destination file does not exist, the whole file will be uploaded.
        /// <para>NOTE: It is required that the local and remote file has same content.</para>
        /// </remarks>
        public long ResumeUploadFile(string localPath, string remotePath)
        {
            long remoteFileSize = 0;
            bool fileExists;
            try
            {
                remoteFileSize = GetFileLength(remotePath);
                fileExists = true;
            }
            catch (SftpException e)
            {
                if (e.Code != SftpErrorCode.NoSuchFile)
                {
                    throw;
                }

                fileExists = false;
            }

            FileInfo localFile = new FileInfo(localPath);
            long fileSize = localFile.Length;
            if (fileExists)
            {
                // the file exists, compares size and returns if sizes are equal
                if (fileSize == remoteFileSize)
                {
                    return 0;
                }
                else if (fileSize < remoteFileSize)
                {
                    // remote file size is bigger than local file size, possibly the files are different
                    return -1;
                }
            }

            return UploadFile(localPath, remotePath, remoteFileSize, remoteFileSize, -1);
        }

        /// <summary>
        /// Resuming downloading a remote file.
        /// </summary>
        /// <param name="remotePath">the remote path to be created</param>
        /// <param name="localPath"></param>
        /// <returns>Size of the file transferred, -1 if it fails.</returns>
        /// <exception cref="Quatezo.IO.FileOperationException">Remote path is not valid.</exception>
        /// <exception cref="Quatezo.Net.SftpException"></exception>
        /// <remarks>
        /// If the destination file does not exist, the whole file will be downloaded.
        /// <para>NOTE: It is required that the local and remote file has same content.</para>
        /// </remarks>
        public long ResumeDownloadFile(string remotePath, string localPath)
        {
            long remoteSize;
            return ResumeDownloadFile(remotePath, localPath, out remoteSize);
        }

        /// <summary>
        /// Resuming downloading a remote file.
        /// </summary>
        /// <param name="remotePath">the remote path to be created</param>
        /// <param name="localPath"></param>
        /// <param name="remoteSize"></param>
        /// <returns></returns>
        /// <exception cref="Quatezo.IO.FileOperationException">Remote path is not valid.</exception>
        /// <exception cref="Quatezo.Net.SftpException"></exception>
        /// <remarks>
        /// If the destination file does not exist, the whole file will be downloaded.
        /// <para>NOTE: It is required that the local and remote file has same content.</para>
        /// </remarks>
        public long ResumeDownloadFile(string remotePath, string localPath, out long remoteSize)
        {
            remoteSize = GetFileLength(remotePath);

            FileInfo localFile = new FileInfo(localPath);
            long fileSize;

            if (localFile.Exists)
            {
                fileSize = localFile.Length;
                if (fileSize == remoteSize)
                {
                    // local file size is equal to remote file size, they are likely the same.
                    return 0;
                }
                else if (fileSize > remoteSize)
                {
                    // remote file is shorter than local file, possibly the files are different
                    return -1;
                }
            }
            else
            {
                fileSize = 0;
            }


            return DownloadFileInternal(FileMode.OpenOrCreate, null, remotePath, remoteSize, localPath, fileSize, fileSize, -1);
        }

        #endregion

        /// <summary>
        /// Must be here because the method is being called by reflection.
        /// </summary>
        [global::UltimateEntity] 
        internal static string ValidateMethods()
        {
            return global::MethodsValidator.Validate(typeof(SftpClientMethodList));
        }

        #endregion

        #region Events

        /// <summary>
        /// Occurs when a banner message is received from the server.
        /// </summary>
        [Description("Occurs when a banner message is received from the server.")]
        public event BannerEventHandler Banner
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this._banner += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this._banner -= value; }
        }

        /// <summary>Raises the Banner event. </summary>
        /// <param name="e">Event data.</param>
        protected virtual void OnBanner(object sender, BannerEventArgs e)
        {
            if (_banner != null)
            {
                _banner(this, e);
            }
        }


        /// <summary>
        /// Occurs when a fingerprint is received from the server and needs to be validated.
        /// </summary>
        [Description("Occurs when a fingerprint is received from the server and needs to be validated.")]
        public event HostKeyVerifyingEventHandler HostKeyVerifying
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this._hostKeyVerifying += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this._hostKeyVerifying -= value; }
        }

        /// <summary>
        /// Raises the HostKeyVerifying event.
        /// </summary>
        protected virtual void OnHostKeyVerifying(object sender, HostKeyVerifyingEventArgs e)
        {
            if (_hostKeyVerifying != null)
            {
                _hostKeyVerifying(this, e);
            }
            else
            {
                e.Accept = true;
            }
        }


        /// <summary>
        /// Occurs when a command has been sent to or a response has been received from the server.
        /// </summary>
        [Description("Occurs when a command has been sent to or a response has been received from the server.")]
        public event CommandResponseEventHandler CommandResponse
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this._commandResponse += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this._commandResponse -= value; }
        }
        
        /// <summary>
        /// Raises the CommandResponse event.
        /// </summary>
        protected virtual void OnCommandResponse(CommandResponseEventArgs e)
        {
            if (_commandResponse != null)
            {
                _commandResponse(this, e);
            }
        }


        /// <summary>
        /// Occurs when a file and directory listing item is received by ListDirectory, GetRawList or GetNameList methods.
        /// </summary>
        [Description("Occurs when a file and directory listing item is received by ListDirectory, GetRawList or GetNameList methods.")]
        public event SftpListingEventHandler Listing
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this._listing += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this._listing -= value; }
        }
     
        /// <summary>
        /// Raises the Listing event.
        /// </summary>
        protected virtual void OnListing(SftpListingEventArgs e)
        {
            if (_listing != null)
            {
                _listing(this, e);
            }
        }


        /// <summary>
        /// Occurs when the state of the Sftp object is changed.
        /// </summary>
        [Description("Occurs when the state of the Sftp object is changed.")]
        public event RemoteFileSystemStateChangedEventHandler StateChanged
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { this._stateChanged += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { this._stateChanged -= value; }
        }

        /// <summary>
        /// Raises the StateChanged event.
        /// </summary>
        protected virtual void OnStateChanged(RemoteFileSystemStateChangedEventArgs e)
        {
            if (_stateChanged != null)
            {
                _stateChanged(this, e);
            }
        }
        
        /// <summary>
        /// Occurs when user's password need to be changed.
        /// </summary>
        [Description("Occurs when user's password need to be changed.")]
        public event PasswordChangeRequestEventHandler PasswordChangeRequest
        {
            [MethodImpl(MethodImplOptions.Synchronized)]
            add { _passwordChangeRequest += value; }
            [MethodImpl(MethodImplOptions.Synchronized)]
            remove { _passwordChangeRequest -= value; }
        }

        /// <summary>
        /// Raises the PasswordChangeRequest event.
        /// </summary>
        protected virtual void OnPasswordChangeRequest(object sender, PasswordChangeRequestEventArgs e)
        {
            if (_passwordChangeRequest != null)
            {
                _passwordChangeRequest(this, e);
            }
        }

        #endregion
    }
}
