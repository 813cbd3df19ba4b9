using System;
using System.Runtime.Serialization;

namespace NorraTix.Licensing.Ftp
{
	/// <summary>
	/// The licence check that every Ftp instance passes through when it is created. No licence key
	/// for the component exists, so the check always refuses: it throws an
	/// <see cref="UltimateLicenseException"/> and no Ftp object is built.
	/// </summary>
	public static class UltimateLicenseManager
	{
		public static void ValidateLicense()
		{
			throw new UltimateLicenseException("No licence key for the FTP component could be read, so the component cannot be used.", UltimateLicenseExceptionStatus.UnableToRead);
		}
	}

	/// <summary>
	/// Raised when the licence check refuses; <see cref="Status"/> tells why.
	/// </summary>
	[Serializable]
	public class UltimateLicenseException : Exception
	{
		private readonly UltimateLicenseExceptionStatus status;

		public UltimateLicenseException(string message, UltimateLicenseExceptionStatus status) : base(message)
		{
			this.status = status;
		}

		protected UltimateLicenseException(SerializationInfo info, StreamingContext context) : base(info, context)
		{
			status = (UltimateLicenseExceptionStatus)info.GetValue("status", typeof(UltimateLicenseExceptionStatus));
		}

		public override void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			base.GetObjectData(info, context);
			info.AddValue("status", status);
		}

		public UltimateLicenseExceptionStatus Status
		{
			get { return status; }
		}
	}
}
