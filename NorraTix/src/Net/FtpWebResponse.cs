using System;
using System.IO;
using System.Net;

namespace NorraTix.Net
{
  /// <summary>Represents response from FTP server.</summary>
  public class FtpWebResponse : WebResponse
  {
    private readonly Stream stream;
    private readonly Uri uri;
    private readonly WebHeaderCollection webHeaders = new WebHeaderCollection();


    internal FtpWebResponse(Stream stream, Uri uri)
    {
      // This header and the ContentType property both report a fixed value, regardless of what was
      // transferred.
      webHeaders.Add("Content-type", "binary/octet-stream");
      this.uri = uri;
      this.stream = stream;
    }

    /// <summary>Closes the resource after response was received.</summary>
    public override void Close()
    {
      // Closing the response closes the wrapped stream. For downloads this is an FtpBoundStream
      // that also owns the FTP connection.
      stream.Close();
    }


    /// <summary>Gets a Stream containing the body of the response from an Internet resource.</summary>
    /// <returns>An Stream containing the body of the response.</returns>
    public override Stream GetResponseStream()
    {
      return stream;
    }


    #region Unsupported
    /// <summary>Gets the size in bytes of an Internet resource.</summary>
    public override long ContentLength
    {
      get
      {
        throw new System.NotSupportedException(string.Format("FtpWebRequest does not support {0}.", "ContentLength"));
      }
    }
    #endregion

    /// <summary>Gets the mime-type of the received content.</summary>
    public override string ContentType
    {
      get
      {
        return "binary/octet-stream";
      }
    }


    /// <summary>Gets the headers that are associated with this response from the server.</summary>
    public override WebHeaderCollection Headers
    {
      get
      {
        return webHeaders;
      }
    }

    /// <summary>Gets an Uri instance that contains the URI of the Internet resource that responded to the request.</summary>
    public override Uri ResponseUri
    {
      get
      {
        return uri;
      }
    }
  }
}
