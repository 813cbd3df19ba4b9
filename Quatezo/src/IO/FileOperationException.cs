/*
 * The exception raised for failed file operations, carrying a FileOperationExceptionStatus;
 * constructors that take no status set UnknownError. The status survives binary serialization:
 * GetObjectData stores it under the key "status" after the base data, and the protected
 * constructor reads it back from that key.
 */
using System;
using System.Runtime.Serialization;
using System.Security.Permissions;

namespace Quatezo.IO
{
	[Serializable]
	public class FileOperationException : Exception
	{
		private readonly FileOperationExceptionStatus _status;

		public FileOperationException(string message) : base(message) { _status = FileOperationExceptionStatus.UnknownError; }

		public FileOperationException(string message, FileOperationExceptionStatus status) : base(message) { _status = status; }
		public FileOperationException(string message, Exception innerException) : this(message, innerException, FileOperationExceptionStatus.UnknownError) { }
		public FileOperationException(string message, Exception innerException, FileOperationExceptionStatus status) : base(message, innerException) { _status = status; }

		protected FileOperationException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			if(info == null)
				throw new ArgumentNullException("info");
			// GetValue throws SerializationException if the data holds no "status" entry.
			_status = (FileOperationExceptionStatus)info.GetValue("status", typeof(FileOperationExceptionStatus));
		}

		/// <summary>
		/// Demands serialization-formatter permission from callers before the object data is
		/// written.
		/// </summary>
		[SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if(info == null)
				throw new ArgumentNullException(@"info");
			base.GetObjectData(info, context);
			info.AddValue("status", _status);
		}

		public FileOperationExceptionStatus Status { get { return _status; } }
	}
}
