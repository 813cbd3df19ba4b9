/*
 * Bit flags that name which SFTP file attributes a packet carries, plus some preset masks.
 */
using System;

namespace Quatezo.Net {
	[Flags]
	internal enum PckFxpAttributeFlags : uint {
		/// <summary>
		/// All is EXTENDED (2147483648) plus every bit from 1 through 256, which sum to 511.
		/// </summary>
		[UltimateEntity]
		All = 2147484159u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_ACCESSTIME = 8u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_ACL = 64u,
		/// <summary>
		/// This has the same value, 8, as ACCESSTIME, so the two cannot be told apart.
		/// </summary>
		[UltimateEntity]
		SSH_FILEXFER_ATTR_ACMODTIME = 8u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_CREATETIME = 16u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_EXTENDED = 2147483648u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_MODIFYTIME = 32u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_OWNERGROUP = 128u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_PERMISSIONS = 4u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_SIZE = 1u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_SUBSECOND_TIMES = 256u,
		[UltimateEntity]
		SSH_FILEXFER_ATTR_UIDGID = 2u,
		/// <summary>
		/// 191 is SIZE, UIDGID, PERMISSIONS, ACCESSTIME, CREATETIME, MODIFYTIME and OWNERGROUP.
		/// Supported4 (181) drops UIDGID and ACCESSTIME.
		/// </summary>
		[UltimateEntity]
		Supported = 191u,
		[UltimateEntity]
		Supported4 = 181u
	}
}
