using System;
using System.IO;
using System.Net.Sockets;
using System.Text;
using System.ComponentModel;
using System.Runtime.CompilerServices;
using Quatezo;
using Quatezo.IO;
using Quatezo.Net;

namespace NorraTix.Net
{
  public partial class Ftp : FileSystem, IRemoteFileSystem
  {
    internal struct TransferResult {
        public long Bytes;
        public FtpResponse Response;
    }

    #region Abstract class implementation
    /// <summary>
    /// The property is hidden from the designer and from serialization because its value is fixed,
    /// not configurable.
    /// </summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public override char[] DirectorySeparators { get { return FileSystemPath.WindowsDirectorySeparators; } }
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
    public override char[] InvalidPathChars { get { return FileSystemPath.InvalidRemotePathChars; } }
    public override string NormalizePath(string path)
    {
      return FileSystemPath.NormalizePath(path);
    }
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public override CanGetStreamResult CanGetStreamForWriting { get { return CanGetStreamResult.Yes; } }
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
    public override CanGetStreamResult CanGetStreamForReading { get { return CanGetStreamResult.Yes; } }
    public override IFileInfo CreateFileInfo(string path, FileAttributes attrs, long size, DateTime lastWriteTime)
    {
      FtpFileInfo file = new FtpFileInfo(this, path, GetFileName(path), size, (attrs & FileAttributes.Directory) == FileAttributes.Directory ? FtpFileType.Directory : FtpFileType.File, lastWriteTime);
      return file;
    }
    public override void ValidatePath(string path, string paramName)
    {
      FileSystemPath.ValidateRemotePath(path, paramName);
    }
    public override void ValidatePathCanBeEmpty(string path, string paramName)
    {
      FileSystemPath.ValidateRemotePathCanBeEmpty(path, paramName);
    }
    public override string CombinePath(string path1, string path2)
    {
      return FileSystemPath.Combine(path1, path2);
    }
    public override string GetDirectoryName(string path)
    {
      return FileSystemPath.GetRemoteDirectoryName(path);
    }
    public override string GetFileName(string path)
    {
      return FileSystemPath.GetRemoteFileName(path);
    }
    public override bool IsPathRooted(string path)
    {
      return FileSystemPath.IsPathRooted(path);
    }
    public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, long sourceOffset, IFileInfo destinationFile, long destinationOffset, long length)
    {
      // -1 as the length means "to the end of the source stream". Positional arguments:
      // destinationOffset comes before sourceOffset here.
      return UploadStream("STOR", destinationFile.FullName, (FileSystem)sourceFileSystem, sourceFile != null ? sourceFile.FullName : null, source, destinationOffset, sourceOffset, length, false).Bytes;
    }
    public override long TransferDataFromStreamToFile(IFileSystem sourceFileSystem, IFileInfo sourceFile, Stream source, IFileInfo destinationFile)
    {
      return UploadStream("STOR", destinationFile.FullName, (FileSystem)sourceFileSystem, sourceFile != null ? sourceFile.FullName : null, source, 0, 0, -1, false).Bytes;
    }
    public override long TransferDataFromFileToStream(IFileInfo sourceFile, long sourceOffset, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, long length)
    {
      // The length argument is not forwarded: RETR runs from sourceOffset to the end of the file.
      return ReceiveData("RETR " + sourceFile.FullName, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile != null ? destinationFile.FullName : null, destinationStream, sourceOffset, false, false);
    }
    protected internal override long TransferDataFromFileToStream(IFileInfo sourceFile, IFileSystem destinationFileSystem, IFileInfo destinationFile, Stream destinationStream, bool forComparison, long offset)
    {
      return ReceiveData("RETR " + sourceFile.FullName, sourceFile.FullName, sourceFile.Length, (FileSystem)destinationFileSystem, destinationFile != null ? destinationFile.FullName : null, destinationStream, offset, false, forComparison);
    }
    public override Stream GetStreamForWriting(string filePath, long offset)
    {
      return GetUploadStream(filePath, SeekOrigin.Begin, offset);
    }
    public override Stream GetStreamForReading(string filePath, long offset)
    {
      return GetDownloadStream(filePath, SeekOrigin.Begin, offset);
    }
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public override FileSystemFeatures FileSystemFeatures
    {
      get
      {
        // These are the only feature flags this file system reports. Callers use them to decide
        // which operations they may call and which cached values they may update.
        return
          FileSystemFeatures.CacheFileLengthChange
          | FileSystemFeatures.CacheFileTimestampChange
          | FileSystemFeatures.CacheFileCreated
          | FileSystemFeatures.CreateDirectory
          | FileSystemFeatures.DeleteFile;
      }
    }
    [Category("Behavior"), Description("Indicates whether to force the UploadFiles, DownloadFiles and DeleteDirectory methods to change directory before listing a remote directory while transferring or deleting files."), DefaultValue(true)]
    public override bool ChangeDirectoryBeforeListing
    {
      get { return changeDirBeforeListing; }
      set { changeDirBeforeListing = value; }
    }
    [Category("Behavior"), Description("Indicates whether to force the UploadFiles, DownloadFiles and DeleteDirectory methods to change directory before transferring or deleting files."), DefaultValue(false)]
    public override bool ChangeDirectoryBeforeFileOperation
    {
      get { return changeDirBeforeFileOperation; }
      set { changeDirBeforeFileOperation = value; }
    }
    public override IFileSystem Clone()
    {
      // The clone starts unconnected and copies only settings. Reference members such as
      // connectionParameters, encoding and commandResponseHandler are shared with the source, not
      // duplicated.
      Ftp result = new Ftp();
      
      CopyMembersToOtherSystem(result);

      result.authParameters = authParameters;
      result.userName = userName;
      result.hostName = hostName;
      result.port = port;
      result.connectionParameters = connectionParameters;
      result.downloadBlockSize = downloadBlockSize;
      result.encoding = encoding;
      result.serverType = serverType;
      result.connectionTimeoutMilliseconds = connectionTimeoutMilliseconds;
      result.commandResponseHandler = commandResponseHandler;

      return result;
    }
    protected override void EnsuresDirectoryCreated(string directoryPath)
    {
      // The current working directory is known to exist, so the base check, which may issue server
      // commands, is skipped for it.
      if (directoryPath == workingDirectory) return;
      base.EnsuresDirectoryCreated(directoryPath);
    }
    /// <summary>
    /// Sets the local port ranges.
    /// </summary>
    /// <param name="min">The minimum.</param>
    /// <param name="max">The max.</param>
    public void SetLocalPortRange(int min, int max)
    {
      // The lock is held while localPortRange is replaced, so a connection being opened never sees
      // a half-set range.
      Lock();

      // Passing -1 for both bounds is the only way to restore the default range. Any other pair is
      // handed to DefaultSettings as given.
      if (min == -1 && max == -1)
      {
        localPortRange = DefaultSettings.Default; // Use defaults - it can be set back to defaults.
      }
      else
      {
        DefaultSettings range = new DefaultSettings(min, max);
        localPortRange = range;
      }

      Unlock();
    }
    /// <summary>
    /// Encoding for ASCII and control connection commands (default is UTF8).
    /// </summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public System.Text.Encoding Encoding
    {
      get { return encoding; }
      set {
        if (value == null) throw new ArgumentNullException("value");
        encoding = value; 
      }
    }
    /// <summary>
    /// Indicates whether the connections to the FTP server are being secured using any encryption.
    /// </summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool IsConnectionSecured
    {
      get
      {
        bool result;
        lock (syncRoot)
        {
          // The check and the read are done under syncRoot, so a concurrent disconnect cannot
          // clear controlConnection between them.
          if (controlConnection == null) throw new InvalidOperationException("Not connected to the server.");
          result = connectionSecured;
        }
        return result;
      }
    }
    [DefaultValue(false), Description("Indicates whether to send NOOP command during file transfers.")]
    public bool KeepAliveDuringTransfer
    {
      get
      {
        return optionFlags.GetKeepAlive();
      }
      set
      {
        optionFlags.SetKeepAlive(value);
      }
    }
    [Category("Behavior"), Description("Specifies the length of interval between NOOP commands sent during transfer."), DefaultValue(10 * 60)]
    public int KeepAliveInterval
    {
      // The interval is stored in milliseconds and exposed in seconds, so the setter multiplies by
      // 1000 and the getter divides by it.
      get {return keepAliveMilliseconds / 1000; }
      set {
        // Values below 30 seconds are raised silently to 30. The upper bound of 2147483 keeps
        // value * 1000 within int range: 2147483 * 1000 = 2147483000, which is below
        // Int32.MaxValue.
        if (value < 30) value = 30;
        if (value > 2147483) throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        keepAliveMilliseconds = value * 1000;
      }
    }
    /// <summary>
    /// Gets the local endpoint.
    /// </summary>
    /// <value>The local endpoint.</value>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public System.Net.EndPoint LocalEndPoint
    {
      get
      {
        System.Net.EndPoint result;
        lock (syncRoot)
        {
          if (controlConnection == null) throw new InvalidOperationException("Not connected to the server.");
          result = controlConnection.GetLocalEndPoint();
        }
        return result;
      }
    }
    /// <summary>
    /// Gets or sets the maximum allowed download speed (in kilobytes). Set 0 for unlimited speed.
    /// </summary>
    /// <value>The speed of the max download.</value>
    [DefaultValue(0), Description("Specifies the maximum allowed download speed, in kilobytes. For unlimited speed, set this to zero."), Category("Data Transfer")]
    public int MaxDownloadSpeed
    {
      get { return downloadSpeedLimit; }
      set
      {
        // Zero is allowed and means unlimited. The new limit is applied to a transfer stream that
        // is already running, so a change takes effect during a transfer.
        if (value < 0) throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        ThrottledStream stream;
        lock (syncRoot)
        {
          downloadSpeedLimit = value;
          // The stream is read and updated under syncRoot, so a transfer that ends at the same
          // time cannot leave a stale stream holding the old limit.
          stream = transferStream;
          if (stream != null) stream.SetReadLimit(downloadSpeedLimit);
        }
      }
    }
    /// <summary>
    /// Gets or sets the maximum allowed upload speed of this session (in kilobytes). Set 0 for unlimited speed.
    /// </summary>
    /// <value>The speed of the max upload.</value>
    [Category("Data Transfer"), Description("Specifies the maximum allowed upload speed, in kilobytes. For unlimited speed, set this to zero."), DefaultValue(0)]
    public int MaxUploadSpeed
    {
      get { return uploadSpeedLimit; }
      set
      {
        if (value < 0) throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        ThrottledStream stream;
        lock (syncRoot)
        {
          uploadSpeedLimit = value;
          stream = transferStream;
          if (stream != null) stream.SetWriteLimit(uploadSpeedLimit);
        }
      }
    }
    [Description("Specifies the value which specifies the way data transfers are made."), Category("Data Transfer"), DesignerSerializationVisibility(DesignerSerializationVisibility.Content), DefaultValue(true)]
    public bool Passive
    {
      get { return passive; }
      set { passive = value; }
    }
    /// <summary>
    /// Gets or sets an object that controls proxy settings of the current Ftp.
    /// </summary>
    [DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden), Browsable(false)]
    public FtpProxy Proxy
    {
      get
      {
        // While an external proxy is in use this returns null, so callers cannot change the
        // internal proxy object and expect it to be used.
        if (proxyServer != null) return null;
        return proxy;
      }
      set
      {
        // Assigning a proxy clears any external proxy, making the assigned one the active setting.
        if (value == null) throw new ArgumentNullException("value", "Cannot set null proxy.");
        Lock();
        proxy = value;
        proxyServer = null;
        Unlock();
      }
    }
    /// <summary>
    /// Gets the remote endpoint.
    /// </summary>
    /// <value>The remote endpoint.</value>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public System.Net.EndPoint RemoteEndPoint
    {
      get
      {
        System.Net.EndPoint result;
        lock (syncRoot)
        {
          if (controlConnection == null) throw new InvalidOperationException("Not connected to the server.");
          result = controlConnection.GetRemoteEndPoint();
        }
        return result;
      }
    }
    [Description("Indicates whether data transfers are secure."), Category("Data Transfer"), DefaultValue(true)]
    public bool SecureDataTransfers
    {
      get { return secureDataTransfers; }
      set { secureDataTransfers = value; }
    }
    /// <summary>
    /// When connected, holds the type of the server.
    /// </summary>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public ServerType ServerType
    {
      get
      {
        return serverType;
      }
    }

    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public RemoteFileSystemState State
    {
      get
      {
        return connectionState;
      }
      internal set {
        connectionState = value;
      }
    }
    [Description("Specifies the length of time in milliseconds before the operation times out."), Category("Behavior"), DefaultValue(60000)]
    public int Timeout
    {
      get { return connectionTimeoutMilliseconds; }
      set
      {
        // The accepted values are -1, 0 and any positive number. Zero and -1 both mean an infinite
        // timeout and are stored as -1. Values from 1 to 999 are raised to 1000. Example: 250
        // becomes 1000 and 0 becomes -1.
        if (value < -1) throw new ArgumentOutOfRangeException("value", value, "Timeout is out of range of valid values.");
        if (value < 1) value = -1;
        else if (value < 1000) value = 1000;

        Lock();
        connectionTimeoutMilliseconds = value;
        Unlock();
      }
    }

    [Description("Specifies the data transfer mode."), Category("Data Transfer"), DefaultValue(FtpTransferMode.Stream)]
    public FtpTransferMode TransferMode
    {
      get { return requestedTransferMode; }
      set
      {
        // The switch rejects casts of undefined integers to the enum, which the type system alone
        // would accept.
        switch (value)
        {
          case FtpTransferMode.Stream:
          case FtpTransferMode.ZlibCompressed:
          case FtpTransferMode.Block:
            Lock();
            requestedTransferMode = value;
            Unlock();
            break;
          default:
            throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        }
      }
    }
    [Description("Specifies the data transfer type."), Category("Data Transfer"), DefaultValue(FtpTransferType.Binary)]
    public FtpTransferType TransferType
    {
      get { return transferType; }
      set
      {
        switch (value)
        {
          case FtpTransferType.Ascii:
          case FtpTransferType.Binary:
            Lock();
            transferType = value;
            Unlock();
            break;
          default:
            throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        }
      }
    }
    [Category("Data Transfer"), Description("Specifies the size of the upload buffer. Allowed values are 2048 to 16777216."), DefaultValue(65536)]
    public int UploadBlockSize
    {
      get { return uploadBlockSize; }
      set
      {
        // The buffer is reallocated together with the size under the lock, so the stored size and
        // the buffer length always match.
        if (value < 2048 || value > 16777216) throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        Lock();
        uploadBlockSize = value;
        uploadBuffer = new byte[value];
        Unlock();
      }
    }
    [DefaultValue(65536), Category("Data Transfer"), Description("Specifies the size of the download buffer. Allowed values are 2048 to 65536.")]
    public int DownloadBlockSize
    {
      get { return downloadBlockSize; }
      set
      {
        // The buffer is replaced with the size under the lock, so no transfer reads a buffer whose
        // length differs from the stored size.
        if (value < 2048 || value > 16777216) throw new ArgumentOutOfRangeException("value", value, "Argument is out of range of valid values.");
        Lock();
        downloadBlockSize = value;
        downloadBuffer = new byte[value];
        Unlock();
      }
    }
    #endregion
    #region Various properties

    /// <summary>
    /// Gets a value indicating whether this instance is busy.
    /// </summary>
    /// <value><c>true</c> if this instance is busy; otherwise, <c>false</c>.</value>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool IsBusy
    {
      get
      {
        // The instance counts as busy during a transfer or in any in-between state, such as
        // connecting or disconnecting. Only the three settled states count as idle.
        return locked
          || (
            connectionState != RemoteFileSystemState.Connected
            && connectionState != RemoteFileSystemState.Unconnected
            && connectionState != RemoteFileSystemState.Disposed);
      }
    }
    /// <summary>
    /// Determines whether this instance is connected.
    /// </summary>
    /// <returns>
    /// 	<c>true</c> if this instance is connected; otherwise, <c>false</c>.
    /// </returns>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public bool IsConnected
    {
      get
      {
        // A disposed instance throws instead of reporting false, so callers can tell disposal
        // apart from a dropped connection.
        if (connectionState == RemoteFileSystemState.Disposed) throw new ObjectDisposedException("Ftp");
        // A live probe is sent only when the instance believes it is connected. A SocketException
        // returned from the probe means the connection is gone.
        if (!connected) return false;

        System.Net.Sockets.SocketException error;
        error = CheckConnection();
        if (error == null) return true;
        else return false;
      }
    }
    /// <summary>
    /// Gets the name or IP address of the FTP server.
    /// </summary>
    /// <value>The server.</value>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string Server
    {
      get
      {
        return hostName;
      }
    }
    /// <summary>
    /// Gets the port on the FTP server.
    /// </summary>
    /// <value>The port.</value>
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public int Port
    {
      get
      {
        return port;
      }
    }
    RemoteServerOs IRemoteFileSystem.ServerOs // Not supported by FTP.
    {
      // The getter always returns the default value, and assignments are ignored.
      get { return default(RemoteServerOs); }
      set { }
    }
    [Browsable(false), DesignerSerializationVisibility(DesignerSerializationVisibility.Hidden)]
    public string UserName
    {
      get
      {
        return userName;
      }
    }
    [Category("Behavior"), DefaultValue(true), Description("Indicates whether to enable UTF-8 name encoding if server supports.")]
    public bool UseUtf8
    {
      // Each of these flags is a single bit in features, so clearing one leaves the other protocol
      // options unchanged.
      get { return (features & ProtocolFeatures.Mode1024) != 0; }
      set {
        if (value) features |= ProtocolFeatures.Mode1024;
        else features &= ~ProtocolFeatures.Mode1024;
      }
    }
    [Description("Indicates whether to enable MLST extension - server supports directory and file listings for machine processing. By default, this property is false."), DefaultValue(false), Category("Behavior")]
    public bool UseMlst
    {
      get { return (features & ProtocolFeatures.Mode1) != 0; }
      set {
        if (value) features |= ProtocolFeatures.Mode1;
        else features &= ~ProtocolFeatures.Mode1;
      }
    }

    [Description("Indicates whether to send Telnet interrupt signal to an FTP server before the QUIT command."), DefaultValue(true), Category("Data Transfer")]
    public bool SendTelnetInterruptSignal
    {
      get
      {
        // The stored flag has the opposite sense, so it is negated both ways.
        return !optionFlags.GetNoTelnetInterrupt();
      }
      set {
        optionFlags.SetNoTelnetInterrupt(!value);
      }
    }
    [DefaultValue(true), Category("Data Transfer"), Description("Indicates whether to send the ABOR command when aborting download.")]
    public bool SendAbortCommand
    {
      get
      {
        return !optionFlags.GetNoAbortCommand();
      }
      set {
        optionFlags.SetNoAbortCommand(!value);
      }
    }
    #endregion

    /// <summary>
    /// Synchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="sourceStream">The source stream.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <returns>The size of uploaded bytes.</returns>
    public long ResumeUploadFile(System.IO.Stream sourceStream, string remotePath)
    {
      if (sourceStream == null) throw new ArgumentNullException("sourceStream");

      long resumeOffset = 0;
      bool fileExists;

      try
      {
        resumeOffset = GetFileLength(remotePath);
        fileExists = true;
      }
      catch (FtpException ex)
      {
        // Only a 550 reply is taken to mean the remote file does not exist, so the upload starts
        // from offset zero. Any other FTP failure, or a failure with no reply, is rethrown, so a
        // resume never silently restarts after an unrelated error.
        if (ex.Response == null || ex.Response.Code != 550)
          throw;

        fileExists = false;
      }

      long sourceLength = sourceStream.Length;

      // The length checks apply only when the remote file exists. For a missing file the whole
      // stream is appended from offset zero. Example: a 1000-byte stream against a 400-byte remote
      // file appends from offset 400. A 400-byte remote file returns 0, and a 1200-byte remote
      // file returns -1, without any transfer.
      if (fileExists)
      {
        if (sourceLength == resumeOffset)
          return 0;

        if (sourceLength < resumeOffset)
          return -1;
      }

      // -1 as the length means "to the end of the source", so the rest of the stream after
      // resumeOffset is sent.
      return AppendFile(sourceStream, remotePath, resumeOffset, -1);
    }

    /// <summary>
    /// Synchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <returns>The size of uploaded bytes.</returns>
    public long ResumeUploadFile(string localPath, string remotePath)
    {
      long resumeOffset = 0;
      bool fileExists;

      try
      {
        resumeOffset = GetFileLength(remotePath);
        fileExists = true;
      }
      catch (FtpException ex)
      {
        // This uses the same 550 rule as the stream overload: only "file not found" allows a fresh
        // upload, and every other FtpException propagates.
        if (ex.Response == null || ex.Response.Code != 550)
          throw;

        fileExists = false;
      }

      // The local length is read only after the remote length is known, so the comparison uses the
      // file as it is at that moment. FileInfo.Length throws FileNotFoundException if the local
      // file is missing.
      System.IO.FileInfo fileInfo = new System.IO.FileInfo(localPath);
      long fileLen = fileInfo.Length;

      if (fileExists)
      {
        if (fileLen == resumeOffset)
          return 0;

        if (fileLen < resumeOffset)
          return -1;
      }

      // -1 for the length sends everything from resumeOffset to the end of the local file.
      return AppendFile(localPath, remotePath, resumeOffset, -1);
    }

    /// <summary>
    /// Synchronously resumes a failed downloading of a file. If the local file already exists, its full length
    /// is used as a resume point.
    /// </summary>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="localPath">The local path.</param>
    /// <returns>The size of downloaded bytes.</returns>
    public long ResumeDownloadFile(string remotePath, string localPath)
    {
      long remoteSize;
      return ResumeDownloadFile(remotePath, localPath, out remoteSize);
    }

    /// <summary>
    /// Synchronously resumes a failed downloading of a file. If the local file already exists, its full length
    /// is used as a resume point.
    /// </summary>
    /// <param name="remotePath"></param>
    /// <param name="localPath"></param>
    /// <param name="remoteSize"></param>
    /// <returns>The size of downloaded bytes.</returns>
    public long ResumeDownloadFile(string remotePath, string localPath, out long remoteSize)
    {
      // There is no 550 handling here. If the remote file is missing, the FtpException from
      // GetFileLength reaches the caller before any local file is touched.
      remoteSize = GetFileLength(remotePath);
      System.IO.FileInfo localFile = new System.IO.FileInfo(localPath);
      long length;

      if (localFile.Exists)
      {
        length = localFile.Length;

        // Example: with a 1000-byte remote file, a 1000-byte local file returns 0 and a 1500-byte
        // one returns -1, without any transfer. A 300-byte one resumes at 300. A missing local
        // file downloads from 0.
        if (length == remoteSize)
          return 0;

        if (length > remoteSize)
          return -1;
      }
      else
      {
        length = 0;
      }

      // The same value is passed as both the remote start offset and the local write offset, so
      // the bytes received continue exactly where the local file ends.
      return DownloadFile(remotePath, localPath, length, length);
    }

    #region ResumeUploadFile with events
    /// <summary>
    /// Occurs after a BeginResumeUploadFile call has been completed.
    /// </summary>
    [Description("Occurs after a BeginResumeUploadFile call has been completed.")]
    public event EventHandler<AsyncMethodCompletedEventArgs> ResumeUploadFileCompleted
    {
      // Synchronized accessors lock on the instance, so concurrent subscribe and unsubscribe calls
      // cannot lose a delegate.
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { resumeUploadFileCompleted += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { resumeUploadFileCompleted -= value; }
    }

    protected virtual void OnResumeUploadFileCompleted(IAsyncResult asyncResult)
    {
      // If no handler is attached, the method returns at once. With a SynchronizingObject, the
      // handler is posted through BeginInvoke and runs later on that object's thread. Otherwise it
      // runs synchronously on the completing thread.
      if (resumeUploadFileCompleted == null) return;

      if (SynchronizingObject != null)
      {
        SynchronizingObject.BeginInvoke(resumeUploadFileCompleted, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
      }
      else
      {
        resumeUploadFileCompleted(this, new AsyncMethodCompletedEventArgs(asyncResult));
      }
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="sourceStream">The source stream.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="callback">The callback.</param>
    /// <param name="state">The state.</param>
    /// <returns></returns>
    public IAsyncResult BeginResumeUploadFile(System.IO.Stream sourceStream, string remotePath, AsyncCallback callback, object state)
    {
      if (sourceStream == null)
        throw new ArgumentNullException("sourceStream", "Stream cannot be null.");
      // Arguments are validated before queuing, so bad input throws on the calling thread and not
      // later in EndResumeUploadFile.
      FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
      return BeginInvoke(callback, state, FtpMethodCache.ResumeUploadStreamMethod, new object[] { sourceStream, remotePath });
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="sourceStream">The source stream.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="state">The state.</param>
    /// <returns>The size of uploaded bytes.</returns>
    public IAsyncResult BeginResumeUploadFile(System.IO.Stream sourceStream, string remotePath, object state)
    {
      // Passing OnResumeUploadFileCompleted as the callback is what raises
      // ResumeUploadFileCompleted. The overload that takes an explicit callback raises no event.
      return BeginResumeUploadFile(sourceStream, remotePath, OnResumeUploadFileCompleted, state);
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="sourceStream">The source stream.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <returns>State object.</returns>
    public IAsyncResult BeginResumeUploadFile(System.IO.Stream sourceStream, string remotePath)
    {
      return BeginResumeUploadFile(sourceStream, remotePath, OnResumeUploadFileCompleted, null);
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="callback">The callback.</param>
    /// <param name="state">The state.</param>
    /// <returns>The size of uploaded bytes.</returns>
    public IAsyncResult BeginResumeUploadFile(string localPath, string remotePath, AsyncCallback callback, object state)
    {
      FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
      FileSystemPath.ValidateLocalPath(localPath, "localPath");
      return BeginInvoke(callback, state, FtpMethodCache.ResumeUploadFileMethod, new object[] { localPath, remotePath });
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="state">The state.</param>
    /// <returns>The size of uploaded bytes.</returns>
    public IAsyncResult BeginResumeUploadFile(string localPath, string remotePath, object state)
    {
      return BeginResumeUploadFile(localPath, remotePath, OnResumeUploadFileCompleted, state);
    }

    /// <summary>
    /// Asynchronously resumes a failed uploading of a file.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <returns>State object.</returns>
    public IAsyncResult BeginResumeUploadFile(string localPath, string remotePath)
    {
      return BeginResumeUploadFile(localPath, remotePath, OnResumeUploadFileCompleted, null);
    }

    /// <summary>
    /// Waits for the pending asynchronous upload operation to complete.
    /// </summary>
    /// <param name="asyncResult">The async result.</param>
    /// <returns>Maximum length, -1 if not possible to resume.</returns>
    public long EndResumeUploadFile(IAsyncResult asyncResult)
    {
      // The return value has the same meaning as in the synchronous method: bytes sent, 0 if the
      // file was already complete, and -1 if the remote file is longer.
      return (long)EndInvoke(asyncResult, FtpMethodCache.ResumeUploadStreamMethod);
    }
    #endregion
    #region ResumeDownloadFile with events
    /// <summary>
    /// Occurs after a BeginResumeDownloadFile call has been completed.
    /// </summary>
    [Description("Occurs after a BeginResumeDownloadFile call has been completed.")]
    public event EventHandler<AsyncMethodCompletedEventArgs> ResumeDownloadFileCompleted
    {
      [MethodImpl(MethodImplOptions.Synchronized)]
      add { resumeDownloadHandler += value; }
      [MethodImpl(MethodImplOptions.Synchronized)]
      remove { resumeDownloadHandler -= value; }
    }

    protected virtual void OnResumeDownloadFileCompleted(IAsyncResult asyncResult)
    {
      if (resumeDownloadHandler != null)
      {
        // When SynchronizingObject is set, the event is marshalled asynchronously. When it is
        // null, handlers run on the worker thread that finished the download.
        if (SynchronizingObject != null)
        {
          SynchronizingObject.BeginInvoke(resumeDownloadHandler, new object[] { this, new AsyncMethodCompletedEventArgs(asyncResult) });
        }
        else
        {
          resumeDownloadHandler(this, new AsyncMethodCompletedEventArgs(asyncResult));
        }
      }
    }

    /// <summary>
    /// Asynchronously resumes a failed downloading of the file. If local file exists, its full length is used as a resume point.
    /// </summary>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="localPath">The local path.</param>
    /// <param name="callback">The callback.</param>
    /// <param name="state">The state.</param>
    /// <returns>The size of downloaded bytes.</returns>
    public IAsyncResult BeginResumeDownloadFile(string remotePath, string localPath, AsyncCallback callback, object state)
    {
      FileSystemPath.ValidateRemotePath(remotePath, "remotePath");
      // Both paths are checked up front, so invalid paths throw synchronously before any work is
      // queued.
      FileSystemPath.ValidateLocalPath(localPath, "localPath");
      return BeginInvoke(callback, state, FtpMethodCache.ResumeDownloadFileMethod, new object[] { remotePath, localPath });
    }

    /// <summary>
    /// Asynchronously resumes a failed downloading of the file. If local file exists, its full length is used as a resume point.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <param name="state">The state.</param>
    /// <returns>The size of downloaded bytes.</returns>
    public IAsyncResult BeginResumeDownloadFile(string localPath, string remotePath, object state)
    {
      return BeginResumeDownloadFile(localPath, remotePath, OnResumeDownloadFileCompleted, state);
    }

    /// <summary>
    /// Asynchronously resumes a failed downloading of the file. If local file exists, its full length is used as a resume point.
    /// </summary>
    /// <param name="localPath">The local path.</param>
    /// <param name="remotePath">The remote path.</param>
    /// <returns>The size of downloaded bytes.</returns>
    public IAsyncResult BeginResumeDownloadFile(string localPath, string remotePath)
    {
      return BeginResumeDownloadFile(localPath, remotePath, OnResumeDownloadFileCompleted, null);
    }

    /// <summary>
    /// Waits for the pending asynchronous download operation to complete.
    /// </summary>
    /// <param name="asyncResult">The async result.</param>
    /// <returns>Maximum length, -1 if not possible to resume.</returns>
    public long EndResumeDownloadFile(IAsyncResult asyncResult)
    {
      // The result holds the bytes downloaded, 0 if the local file was already complete, and -1 if
      // it is longer than the remote file.
      return (long)EndInvoke(asyncResult, FtpMethodCache.ResumeDownloadFileMethod);
    }
    #endregion
  }
}
