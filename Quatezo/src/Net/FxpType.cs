/*
 * SFTP file type codes, where regular is 1 and unknown is 5.
 */
namespace Quatezo.Net {
	internal enum FxpType : uint {
		[UltimateEntity]
		SSH_FILEXFER_TYPE_DIRECTORY = 2u,
		[UltimateEntity]
		SSH_FILEXFER_TYPE_REGULAR = 1u,
		[UltimateEntity]
		SSH_FILEXFER_TYPE_SPECIAL = 4u,
		[UltimateEntity]
		SSH_FILEXFER_TYPE_SYMLINK = 3u,
		[UltimateEntity]
		SSH_FILEXFER_TYPE_UNKNOWN = 5u
	}
}
