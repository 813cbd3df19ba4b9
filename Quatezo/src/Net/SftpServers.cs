/*
 * Remote SFTP server implementations. Unknown is first, so it is the default zero value.
 */
namespace Quatezo.Net {
	internal enum SftpServers {
		[UltimateEntity]
		Unknown,
		[UltimateEntity]
		OpenSsh,
		[UltimateEntity]
		GlobalScape,
		[UltimateEntity]
		WeOnlyDo1,
		[UltimateEntity]
		WeOnlyDo2,
		[UltimateEntity]
		ShellFtp,
		[UltimateEntity]
		BitVise,
		[UltimateEntity]
		WsFtp,
		[UltimateEntity]
		CoreFtp,
		[UltimateEntity]
		JScape,
		[UltimateEntity]
		ModSftp
	}
}
