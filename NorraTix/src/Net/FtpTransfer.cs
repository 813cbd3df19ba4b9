/*
 * Names FTP listing commands, transfer modes with explicit numeric values, and ASCII or binary
 * transfer types.
 */
using System.Collections.Generic;
using System.Net.Sockets;
using System.Text;

namespace NorraTix.Net {
	public enum FtpListingCommand {
		List,
		Nlst,
		Mlsd
	}

	public enum FtpTransferMode {
		Block = 3,
		Stream = 1,
		ZlibCompressed = 2
	}

	public enum FtpTransferType {
		Ascii,
		Binary
	}
}
