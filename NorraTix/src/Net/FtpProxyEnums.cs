/*
 * Lists the proxy kinds an FTP connection can use and the HTTP CONNECT authentication schemes.
 */
using System.Net.Sockets;

namespace NorraTix.Net {
    public enum FtpProxyHttpConnectAuthMethod {
        Basic,
        Ntlm
    }

    public enum FtpProxyType {
        None,
        Socks4,
        Socks4A,
        Socks5,
        HttpConnect,
        Site,
        User,
        Open
    }
}
