/*
 * Holds one FTP server reply: a three-digit code, its hundreds digit in codeGroup, the info text
 * and, when set, the raw reply. Parse fills the code and text and clears the raw reply, so SetRaw
 * must follow it. Reset empties every field for reuse, and RawResponse rebuilds and caches a raw
 * form when none is stored.
 */
using System;

namespace NorraTix.Net
{
  /// <summary>Represents a response from FTP server.</summary>
  [Serializable]
  public class FtpResponse
  {
    private int code;
    internal int codeGroup;
    private string infoText;
    private string rawResponse;


    internal FtpResponse() {}

    internal FtpResponse(int code, string infoText, string rawResponse)
    {
      if(code < 100 || code >= 600)
        throw new ArgumentOutOfRangeException("code", code, "Argument is out of range of valid values.");
      this.code = code;
      this.codeGroup = this.code / 100;
      this.infoText = infoText;
      this.rawResponse = rawResponse;
    }


    internal FtpResponse Copy()
    {
      // Building with 200 passes the constructor's range check before the real code is copied in,
      // so a reset instance with code 0 can still be copied.
      FtpResponse copy = new FtpResponse(200, infoText, rawResponse);
      copy.code = code;
      copy.codeGroup = (this.code/100);
      return copy;
    }

    internal void Reset()
    {
      code = 0;
      codeGroup = 0;
      infoText = null;
      rawResponse = null;
    }

    /// <summary>
    /// Reads three digits as the code and the text from index 4 up to endIndex; for "226 Done" with
    /// endIndex 8 this gives code 226, group 2 and text "Done". A short or non-numeric buffer
    /// becomes an InvalidResponse FtpException.
    /// </summary>
    internal void Parse(string buf, int endIndex)
    {
      try
      {
        code = int.Parse(buf.Substring(0, 3));
        codeGroup = code/100;
        infoText = buf.Substring(4, endIndex - 4).Trim();
        rawResponse = null;
      }
      catch
      {
        throw new FtpException("Invalid FTP code.", FtpExceptionStatus.InvalidResponse);
      }

      // Invalid code
      if(code < 100 || code >= 600)
        throw new FtpException(string.Format("Invalid FTP response ({0}).", "D"), FtpExceptionStatus.InvalidResponse);
    }

    internal void SetRaw(string buf, int endIndex)
    {
      infoText = buf.Substring(endIndex + 4, buf.Length - endIndex - 6);
      rawResponse = buf;
    }

    /// <summary>Gets the FTP code as a number.</summary>
    public int Code
    {
      get
      {
        return code;
      }
    }

    /// <summary>Gets the information text received in the reponse, typically the part after the space in the first line.</summary>
    public string InfoText
    {
      get
      {
        return infoText;
      }
    }

    /// <summary>Gets a raw response.</summary>
    public string RawResponse
    {
      get
      {
        if(rawResponse == null)
          rawResponse = code + " " + infoText + "\r\n";
        return rawResponse;
      }
    }
  }
}
