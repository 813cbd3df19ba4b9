using System;
using System.Net;
using System.Net.Sockets;
using System.Runtime.Serialization;
using Quatezo.Net;


namespace NorraTix.Net
{
	/// <summary>
	///  Represents errors when performing FTP operations.
	/// </summary>
	[Serializable]
	public class FtpException : Exception
	{
		readonly FtpResponse response;

		readonly FtpExceptionStatus status;

		/// <summary>
		/// Bytes transferred before the failure; stays zero unless the internal transfer
		/// constructor or a copy sets it.
		/// </summary>
		readonly long transferred;


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with default values.
		/// </summary>
		public FtpException() : this("Unclassifiable FTP error.", null, FtpExceptionStatus.UnknownError)
		{
		}


		internal FtpException(FtpException other) : this(other, other.Message)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with a specified FTP response as the source
		///  of the message.
		/// </summary>
		/// <param name="response">
		///  The FTP response from which the message should originate.
		/// </param>
		public FtpException(FtpResponse response) : base(response.InfoText.Trim(' ', '.') + " (" + response.Code + ").")
		{
			this.response = response;
			this.status = FtpExceptionStatus.ProtocolError;
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with a specified message.
		/// </summary>
		/// <param name="message">
		///  The exception message.
		/// </param>
		public FtpException(string message) : this(message, null, FtpExceptionStatus.UnknownError)
		{
		}


		/// <summary>
		/// Copies status, response and transferred count from the wrapped exception so the new one
		/// reports the same failure with a different message; other becomes the inner exception.
		/// </summary>
		internal FtpException(FtpException other, string message) : base(message, other)
		{
			this.status = other.status;
			this.response = other.response;
			this.transferred = other.transferred;
		}


		internal FtpException(SocketException exception, FtpExceptionStatus status)
			: this(ProxySocketException.GetSocketExceptionMessage(exception), exception, status)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with specified serialized data.
		/// </summary>
		/// <param name="info">
		///  The serialized data.
		/// </param>
		/// <param name="context">
		///  The source and destination of the serialized stream.
		/// </param>
		public FtpException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			// Keys must match those written in GetObjectData; a renamed key fails deserialization
			// of data written earlier.
			this.status = (FtpExceptionStatus)info.GetValue("status", typeof(FtpExceptionStatus));
			this.response = (FtpResponse)info.GetValue("response", typeof(FtpResponse));
			this.transferred = info.GetInt64("transferred");
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with a specified error message and exception
		///  status.
		/// </summary>
		/// <param name="message">
		///  The exception message.
		/// </param>
		/// <param name="status">
		///  The exception status describing the error.
		/// </param>
		public FtpException(string message, FtpExceptionStatus status)
			: this(message, null, status)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with a specified error
		///  message and a reference to the inner exception that is the cause of this exception.
		/// </summary>
		/// <param name="message">
		///  The exception message.
		/// </param>
		/// <param name="innerException">
		///  The inner exception, or null if there is none.
		/// </param>
		public FtpException(string message, Exception innerException): this(message, innerException, FtpExceptionStatus.UnknownError)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpException"/> class with a specified error
		///  message and a reference to the inner exception that is the cause of this exception.
		/// </summary>
		/// <param name="message">
		///  The exception message.
		/// </param>
		/// <param name="innerException">
		///  The inner exception, or null if there is none.
		/// </param>
		/// <param name="status">
		///  The exception status describing the error.
		/// </param>
		public FtpException(string message, Exception innerException, FtpExceptionStatus status)
			: base(message, innerException)
		{
			// ProtocolError is reserved for exceptions built from a server response, so a caller
			// passing it here gets UnknownError instead; only the FtpResponse constructor sets
			// ProtocolError.
			if (status != FtpExceptionStatus.ProtocolError)
			{
				this.status = status;
			}
			else
			{
				this.status = FtpExceptionStatus.UnknownError;
			}
		}


		/// <summary>
		/// Records how many bytes were moved before the failure, for errors raised part way through
		/// a transfer.
		/// </summary>
		internal FtpException(string message, FtpException innerException, FtpExceptionStatus status, long transferred)
			: this(message, innerException, status)
		{
			this.transferred = transferred;
		}


		/// <summary>
		///  Serialized the current <see cref="FtpException"/> into a specified <see cref="SerializationInfo"/>, beginning at a
		///  specified <see cref="StreamingContext"/>.
		/// </summary>
		/// <param name="info">
		///  The stream to populate with data.
		/// </param>
		/// <param name="context">
		///  The stream to populate with data.
		/// </param>
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			// Base data goes first so the message, inner exception and stack trace survive a round
			// trip alongside the three fields added here.
			base.GetObjectData(info, context);
			info.AddValue("status", this.status);
			info.AddValue("response", this.response);
			info.AddValue("transferred", this.transferred);
		}


		/// <summary>
		/// Maps the FTP status onto the closest WebExceptionStatus and keeps the same message, so
		/// callers of a WebRequest-style interface see a standard web error.
		/// </summary>
		internal WebException ToWebException()
		{
			WebExceptionStatus webStatus;
			switch (status)
			{
				case FtpExceptionStatus.ConnectionFailed:
					webStatus = WebExceptionStatus.ConnectFailure;
					break;
				case FtpExceptionStatus.ConnectionClosed:
					webStatus = WebExceptionStatus.ConnectionClosed;
					break;
				case FtpExceptionStatus.UnknownHost:
					webStatus = WebExceptionStatus.NameResolutionFailure;
					break;
				case FtpExceptionStatus.NotFinished:
					webStatus = WebExceptionStatus.Pending;
					break;
				case FtpExceptionStatus.ProtocolError:
					webStatus = WebExceptionStatus.ProtocolError;
					break;
				case FtpExceptionStatus.ReceiveFailed:
					webStatus = WebExceptionStatus.ReceiveFailure;
					break;
				case FtpExceptionStatus.SendFailed:
					webStatus = WebExceptionStatus.SendFailure;
					break;
				case FtpExceptionStatus.InvalidResponse:
					webStatus = WebExceptionStatus.ServerProtocolViolation;
					break;
				case FtpExceptionStatus.Timeout:
					webStatus = WebExceptionStatus.Timeout;
					break;
				// Every status without its own mapping, including UnknownError and AsyncCallError,
				// is reported as RequestCanceled.
				default:
					webStatus = WebExceptionStatus.RequestCanceled;
					break;
			}

			// An AsyncCallError wraps a failure raised elsewhere, so the web error takes that
			// inner cause directly instead of this wrapper; every other status keeps this
			// exception as the inner one.
			if (status != FtpExceptionStatus.AsyncCallError)
			{
				return new WebException(Message, this, webStatus, null);
			}
			return new WebException(Message, InnerException, webStatus, null);
		}


		/// <summary>
		///  Gets the FTP response that generated the exception. Returns null if no response was the source of the
		///  exception.
		/// </summary>
		/// <value>
		///  An <see cref="FtpResponse"/> object.
		/// </value>
		public FtpResponse Response
		{
			get
			{
				return this.response;
			}
		}


		/// <summary>
		///  Gets the exception status describing the error origin and type.
		/// </summary>
		/// <value>
		///  An <see cref="FtpExceptionStatus"/> value.
		/// </value>
		public FtpExceptionStatus Status
		{
			get
			{
				return this.status;
			}
		}
	}
}
