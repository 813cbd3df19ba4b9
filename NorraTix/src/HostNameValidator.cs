using System.Net;
using System.Net.Sockets;

/// <summary>
/// The address checks that the FTP code makes for host names and end points.
/// </summary>
internal static class HostNameValidator
{
    /// <summary>
    /// The address bytes, with an IPv4 address mapped into IPv6 given as its four IPv4 bytes.
    /// </summary>
    public static byte[] GetAddressBytes(IPAddress address)
    {
        if (address.AddressFamily == AddressFamily.InterNetworkV6 && address.IsIPv4MappedToIPv6)
            address = address.MapToIPv4();
        return address.GetAddressBytes();
    }

    /// <summary>
    /// The end point of an address written as text, or null when hostName is a name.
    /// </summary>
    public static IPEndPoint CreateEndPoint(string hostName, int port)
    {
        IPAddress address;
        if (hostName == null || !IPAddress.TryParse(hostName.Trim('[', ']'), out address))
            return null;
        return new IPEndPoint(address, port);
    }
}
