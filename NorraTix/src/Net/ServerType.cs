/*
 * Names identifiable FTP server products; Unknown comes first, so it is the default value.
 */
namespace NorraTix.Net {
	public enum ServerType {
		Unknown,
		Xfb,
		Zftp,
		GlobalScape,
		ConnectEnterpriseUnix,
		WsFtp,
		Nofeel,
		FileZilla,
		Servu,
		VsFtpd,
		VShell,
		Gene6,
		MsFtp7,
		Tumbleweed,
		MsFtp5,
		Cerberus,
		EdiPubnet,
		BlueCoat
	}
}
