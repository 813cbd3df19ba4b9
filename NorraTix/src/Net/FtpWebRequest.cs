using System;
using System.ComponentModel;
using System.IO;
using System.Net;
using System.Threading;

using Quatezo;
using Quatezo.IO;
using Quatezo.Net;
using NorraTix.Net;

namespace NorraTix.Net
{
  /// <summary>Provides extensible Internet FTP support.</summary>
  public partial class FtpWebRequest : WebRequest
  {
    private AsyncResultEx asyncResult;
    private string contentType;
    private NetworkCredential credentials;
    private Ftp ftp;
    private WebHeaderCollection headers;
    private VerbType method;
    private IWebProxy proxy;
    private SecurityMode security;
    private int timeout;
    private static readonly IWebRequestCreate s_creator = new FtpWebRequestCreator();
    private readonly Uri requestUri;


    #region Enums
    private enum VerbType
    {
      Download = 0,
      Upload = 1
    }
    #endregion


    #region Events
    /// <summary>Adds event handler for CommandResponse notifications.</summary>
    public event CommandResponseEventHandler CommandResponse;

    /// <summary>Adds event handler for StateChanged notifications.</summary>
    public event RemoteFileSystemStateChangedEventHandler StateChanged;

    /// <summary>Adds event handler for Progress notifications.</summary>
    public event FileSystemProgressEventHandler Progress;
    #endregion


    /// <summary>
    /// New requests default to download with binary transfer, a 60000 ms timeout and an FtpProxy of
    /// type None.
    /// </summary>
    internal FtpWebRequest(Uri uri)
    {
      proxy = new FtpProxy();
      sslOptions = new SslOptions();

      if(uri == null)
        throw new ArgumentNullException("uri");

      headers = new WebHeaderCollection();
      method = VerbType.Download;
      requestUri = uri;
      timeout = 60000;
    }


    /// <summary>Cancels an asynchronous request to an FTP resource.</summary>
    public override void Abort()
    {
      // The connection is taken under the lock and then cancelled outside it, so Cancel never runs
      // while the lock is held. Aborting only has an effect when an asynchronous operation owns a
      // connection.
      Ftp ftp;
      lock(this)
      {
        if(asyncResult == null || this.ftp == null)
          return;

        ftp = this.ftp;
        this.ftp = null;
      }

      ftp.Cancel();
    }

    /// <summary>Begins an asynchronous request for a Stream object to use to write data to an Internet resource.</summary>
    public override IAsyncResult BeginGetRequestStream(AsyncCallback callback, object state)
    {
      lock(this)
      {
        if(asyncResult != null || ftp != null)
          throw new InvalidOperationException("Previous operation has not finished yet.");

        if(method != VerbType.Upload)
          throw new ProtocolViolationException("Cannot send data with this verb-type.");
      }

      // asyncResult is assigned outside the lock. Two concurrent Begin calls could both pass the
      // check above.
      asyncResult = new AsyncResultEx(this, FtpMethodCache.GetRequestStreamMethod, callback, state, new object[0]);
      asyncResult.Start();
      return asyncResult;
    }

    /// <summary>Begins an asynchronous request to an Internet FTP resource.</summary>
    public override IAsyncResult BeginGetResponse(AsyncCallback callback, object state)
    {
      lock(this)
      {
        if(asyncResult != null || ftp != null)
          throw new InvalidOperationException("Previous operation has not finished yet.");
      }

      asyncResult = new AsyncResultEx(this, FtpMethodCache.GetResponseMethod, callback, state, new object[0]);
      asyncResult.Start();
      return asyncResult;
    }

    /// <summary>
    /// Properties must not change while an asynchronous operation is pending, because
    /// ConnectAndLogIn reads them on the worker.
    /// </summary>
    private void EnsureNoPendingOperation()
    {
      lock(this)
      {
        if(asyncResult != null)
          throw new InvalidOperationException("Cannot set the property while operation is pending.");
      }
    }

    private void ConnectAndLogIn()
    {
      // Timeout is applied only to synchronous calls. During an asynchronous operation the Ftp
      // default timeout stays in effect.
      if(asyncResult == null)
        ftp.Timeout = Timeout;

      // Only an FtpProxy can be handed to Ftp. Any other IWebProxy is ignored here.
      if(proxy is FtpProxy)
        ftp.Proxy = (FtpProxy)proxy;
      ftp.Connect(requestUri.Host, requestUri.Port, sslOptions, security);

      string username, password;
      if(credentials == null)
      {
        // Anonymous login will be attempted,
        // check http://www.ietf.org/rfc/rfc1635.txt for details
        username = "anonymous";
        password = "guest";
      }
      else
      {
        username = credentials.UserName;
        password = credentials.Password;
      }

      // A binary transfer type is set after login so that file bytes are not altered in transit.
      ftp.Authenticate(username, password);
      ftp.TransferType = FtpTransferType.Binary;
    }

    /// <summary>Ends an asynchronous request for a Stream object to use to write data.</summary>
    public override Stream EndGetRequestStream(IAsyncResult asyncResult)
    {
      AsyncResultEx operation = asyncResult as AsyncResultEx;
      if(operation == null || this.asyncResult != operation)
        throw new ArgumentException(string.Format("The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.", "GetRequestStream"));

      // EndInvoke can return an Exception instead of throwing one, so the result is checked below.
      object result = operation.Finish(this, FtpMethodCache.GetRequestStreamMethod);

      // Both fields are cleared before any error is rethrown, so the request can start another
      // operation afterwards.
      lock(this)
      {
        this.asyncResult = null;
        this.ftp = null;
      }
      
      Exception e = result as Exception;
      if(e != null)
      {
        if(e is FtpException)
          throw ((FtpException)e).ToWebException();
        throw new WebException("Asynchronous call exception.", e, WebExceptionStatus.RequestCanceled, null);
      }

      return (FtpBoundStream)result;
    }

    /// <summary>Returns a response from an Internet FTP resource.</summary>
    public override WebResponse EndGetResponse(IAsyncResult asyncResult)
    {
      AsyncResultEx operation = asyncResult as AsyncResultEx;
      if(operation == null || this.asyncResult != operation)
        throw new ArgumentException(string.Format("The IAsyncResult object supplied to End{0} was not returned from the corresponding Begin{0} method on this class.", "GetRequestStream"));

      object result = operation.Finish(this, FtpMethodCache.GetResponseMethod);

      lock(this)
      {
        this.asyncResult = null;
        this.ftp = null;
      }
      
      Exception e = result as Exception;
      if(e != null)
      {
        if(e is FtpException)
          throw ((FtpException)e).ToWebException();
        throw new WebException("Asynchronous call exception.", e, WebExceptionStatus.RequestCanceled, null);
      }

      return (FtpWebResponse)result;
    }

    /// <summary>Gets an IO stream used to upload data.</summary>
    public override Stream GetRequestStream()
    {
      Stream uploadStream = null;
      lock(this)
      {
        if(ftp != null)
          throw new InvalidOperationException("Previous operation has not finished yet.");

        if(method != VerbType.Upload)
          throw new ProtocolViolationException("Cannot send data with this verb-type.");

        // The connection is created and events are wired under the lock, so a concurrent call sees
        // ftp as non-null and fails.
        ftp = CreateFtp();
        ftp.CommandResponse += OnCommandResponse;
        ftp.Progress += OnProgress;
        ftp.StateChanged += OnStateChanged;
      }
  
      Stream stream;
      try
      {
        ConnectAndLogIn();        
        uploadStream = ftp.GetUploadStream(requestUri.PathAndQuery);
        stream = new FtpBoundStream(uploadStream, ftp);
      }
      catch(FtpException ex)
      {
        throw ex.ToWebException();
      }
      catch(Exception e)
      {
        throw new WebException(e.Message, e, WebExceptionStatus.ConnectFailure, null);
      }
      finally
      {
        // On any failure the connection is disposed. On success it stays alive, because
        // FtpBoundStream owns it.
        if(uploadStream == null)
        {
          lock(this)
          {
            if(ftp != null)
            {
              ftp.Dispose();
              ftp = null;
            }
          }
        }
      }

      return stream;
    }

    /// <summary>Returns a response from an Internet FTP resource.</summary>
    public override WebResponse GetResponse()
    {
      Stream downloadStream = null;

      lock(this)
      {
        // A request whose method is upload returns an empty, read-only response without contacting
        // the server. This lets callers follow the usual pattern of writing the request stream and
        // then calling GetResponse.
        if(method != VerbType.Download)
          return new FtpWebResponse(new MemoryStream(new byte[0], false), requestUri);

        if(ftp != null)
          throw new InvalidOperationException("Previous operation has not finished yet.");

        if(method != VerbType.Download)
          throw new ProtocolViolationException("Cannot send data with this verb-type.");

        ftp = CreateFtp();
        ftp.CommandResponse += OnCommandResponse;
        ftp.Progress += OnProgress;
        ftp.StateChanged += OnStateChanged;
      }

      FtpWebResponse response;
      try
      {
        ConnectAndLogIn();
        downloadStream = ftp.GetDownloadStream(requestUri.PathAndQuery);
        response = new FtpWebResponse(new FtpBoundStream(downloadStream, ftp), requestUri);
      }
      catch(FtpException ex)
      {
        throw ex.ToWebException();
      }
      catch(Exception e)
      {
        throw new WebException(e.Message, e, WebExceptionStatus.ConnectFailure, null);
      }
      finally
      {
        if(downloadStream == null)
        {
          lock(this)
          {
            if(ftp != null)
            {
              ftp.Dispose();
              ftp = null;
            }
          }
        }
      }
      return response;
    }

    /// <summary>Raises the CommandResponse event.</summary>
    /// <param name="e">A CommandResponseEventArgs object containing the event data.</param>
    protected virtual void OnCommandResponse(object sender, CommandResponseEventArgs e)
    {
      if(CommandResponse != null)
        CommandResponse(this, e);
    }

    /// <summary>Raises the StateChanged event.</summary>
    /// <param name="e">A RemoteFileSystemStateChangedEventArgs object containing the event data.</param>
    protected virtual void OnStateChanged(object sender, RemoteFileSystemStateChangedEventArgs e)
    {
      if(StateChanged != null)
        StateChanged(this, e);
    }

    /// <summary>Raises the Progress event.</summary>
    /// <param name="e">A FileSystemProgressEventArgs object containing the event data.</param>
    protected virtual void OnProgress(object sender, FileSystemProgressEventArgs e)
    {
      if(Progress != null)
        Progress(this, e);
    }

    #region Unsupported
    /// <summary>Gets or sets the number of bytes of request data being sent.</summary>
    public override long ContentLength
    {
      get
      {
        throw new System.NotSupportedException(string.Format("FtpWebRequest does not support {0}.", "ContentLength"));
      }

      set
      {
        throw new System.NotSupportedException(string.Format("FtpWebRequest does not support {0}.", "ContentLength"));
      }
    }
    #endregion

    /// <summary>Gets or sets the content_type header of the request.</summary>
    public override string ContentType
    {
      get
      {
        return contentType;
      }

      set
      {
        contentType = value;
      }
    }

    /// <summary>Gets a WebRequest instance for the specified URI scheme.</summary>
    public static IWebRequestCreate Creator
    {
      get
      {
        return s_creator;
      }
    }

    /// <summary>When overridden in a descendant class, gets or sets authentication information for the request.</summary>
    public override ICredentials Credentials
    {
      get
      {
        return credentials;
      }

      set
      {
        lock(this)
        {
          if(value != null && !(value is NetworkCredential))
            throw new NotSupportedException("Unsupported credential type.");

          EnsureNoPendingOperation();
          credentials = (NetworkCredential)value;
        }
      }
    }

    #region Unsupported
    /// <summary>When overridden in a descendant class, gets or sets a collection of header name/value pairs associated with the request.</summary>
    public override WebHeaderCollection Headers
    {
      get
      {
        throw new NotSupportedException(string.Format("FtpWebRequest does not support {0}.", "Headers"));
      }
    }
    #endregion

    /// <summary>Gets or sets the protocol method to use in an FTP request.</summary>
    public override string Method
    {
      get
      {
        // Returns "DOWNLOAD" or "UPLOAD", not the verb that was assigned.
        return method.ToString().ToUpper();
      }

      set
      {
        if(value == null)
          throw new ArgumentNullException("value");

        lock(this)
        {
          EnsureNoPendingOperation();
          // GET and RETR map to download; PUT and STOR map to upload. The comparison ignores case.
          switch(value.ToUpper())
          {
            case "GET":
            case "RETR":
              method = VerbType.Download;
              return;

            case "PUT":
            case "STOR":
              method = VerbType.Upload;
              return;

            default:
              throw new ArgumentException(string.Format("Unsupported verb-type: {0}.", value));
          }
        }
      }
    }

    #region Unsupported
    /// <summary>When overridden in a descendant class, gets or sets the preauthentication behavior for a request.</summary>
    public override bool PreAuthenticate
    {
      get
      {
        return false;
      }

      set
      {
        // Nop
      }
    }
    #endregion

    /// <summary>When overridden in a descendant class, gets or sets the network proxy to use to access this Internet resource.</summary>
    public override IWebProxy Proxy
    {
      get
      {
        return proxy;
      }

      set
      {
        // A null proxy is rejected. To go direct, use an FtpProxy of type None.
        if(value == null)
          throw new ArgumentNullException("value");
        proxy = value;        
      }
    }

    /// <summary>When overridden in a descendant class, gets the URI of the Internet resource associated with the request.</summary>
    public override Uri RequestUri
    {
      get
      {
        return requestUri;
      }
    }

    /// <summary>Gets or sets the control connection security mode.</summary>
    /// <remarks>Please note that you may need to set the <see cref="WebRequest.Proxy"/> property to <see cref="FtpProxy"/>.
    /// Explicit control connection security can only be controlled through FtpProxy if your request and client are SecureFTP enabled.</remarks>
    public SecurityMode Security
    {
      get
      {
        return security;
      }

      set
      {
        security = value;
      }
    }

    /// <summary>When overridden in a descendant class, gets or sets the time-out value in milliseconds for a
    /// GetResponse and GetRequestStream call.</summary>
    public override int Timeout
    {
      get
      {
        return timeout;
      }

      set
      {
        // Zero and negative values become -1, meaning no timeout. Values from 1 to 999 are raised
        // to 1000. For example, 250 becomes 1000, while 0 becomes -1.
        if(value < -1)
          throw new ArgumentOutOfRangeException("value", value, "Timeout is out of range of valid values.");

        // Sanity check
        if (value < 1)
          value = -1;
        else if(value < 1000)
          value = 1000;
        timeout = value;
      }
    }


    #region Nested type: RequestFactory
    /// <summary>
    /// Used by the static Creator property. It behaves the same as the public FtpWebRequestCreator.
    /// </summary>
    private class RequestFactory : IWebRequestCreate
    {
      public WebRequest Create(Uri uri)
      {
        return new FtpWebRequest(uri);
      }
    }
    #endregion
  }
}
