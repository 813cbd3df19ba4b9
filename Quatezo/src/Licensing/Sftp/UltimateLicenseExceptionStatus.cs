/*
 * Status values that describe why an SFTP license check failed.
 */
namespace Quatezo.Licensing.Sftp {
	public enum UltimateLicenseExceptionStatus {
		UnableToValidate,
		KeyNotSigned,
		InvalidKey,
		UnableToRead,
		InvalidDate,
		LicenseExpired
	}
}
