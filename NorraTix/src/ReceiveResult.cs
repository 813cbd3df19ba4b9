using System;
using System.Runtime.Serialization;
using System.Text;
using NorraTix.Net;

/// <summary>
/// A failed network exchange, with its status and, where the peer sent any, the data received.
/// </summary>
[Serializable]
public class ReceiveResult : Exception
{
    private readonly FtpExceptionStatus status;
    private readonly byte[] data;

    public ReceiveResult(string message, FtpExceptionStatus status, Exception innerException) : base(message, innerException)
    {
        this.status = status;
    }

    public ReceiveResult(string message, FtpExceptionStatus status, Exception innerException, byte[] response, int offset, int count) : this(message, status, innerException)
    {
        data = new byte[count];
        Array.Copy(response, offset, data, 0, count);
    }

    protected ReceiveResult(SerializationInfo info, StreamingContext context) : base(info, context)
    {
        status = (FtpExceptionStatus)info.GetValue("status", typeof(FtpExceptionStatus));
        data = (byte[])info.GetValue("data", typeof(byte[]));
    }

    public override void GetObjectData(SerializationInfo info, StreamingContext context)
    {
        base.GetObjectData(info, context);
        info.AddValue("status", status);
        info.AddValue("data", data);
    }

    public FtpExceptionStatus Status
    {
        get { return status; }
    }

    /// <summary>
    /// The data received as text (ASCII when no encoding is given), or null when none was.
    /// </summary>
    public object GetData(Encoding encoding)
    {
        if (data == null)
            return null;
        return (encoding ?? Encoding.ASCII).GetString(data);
    }
}
