using System;
using System.Net;

namespace NorraTix.Net
{
  /// <summary>Provides a factory method to resolve absolute URIs that use the FTP protocol.</summary>
  /// <remarks>Use this implementation only to direct your WebRequestFactory class to resolve FTP URLs to FtpWebRequest objects
  /// if you really insist on using WebRequest-family classes. Use this class only if its other usage is the dominant one,
  /// i.e. if you need the ability to work with both UltimateFtp and standard web network request and input stream objects.
  /// Direct usage of Ftp classes is more consistent and usually faster.</remarks>
  public class FtpWebRequestCreator : IWebRequestCreate
  {
    /// <summary>Initializes a new instance of FtpWebRequestCreator.</summary>
    public FtpWebRequestCreator()
    {
    }

    /// <summary>Creates a new FtpWebRequest instance.</summary>
    /// <param name="uri">A universal (absolute) resource contents to query. Note that this implementations supports only 'ftp' URI scheme.</param>
    /// <returns>A new FtpWebRequest instance.</returns>
    public WebRequest Create(Uri uri)
    {
      // The URI scheme is not checked here; a null URI throws ArgumentNullException from the
      // constructor.
      return new FtpWebRequest(uri);
    }
  }
}
