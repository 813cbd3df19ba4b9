using System.Net.Sockets;

namespace Quatezo.Net
{
	#region SshException

	#endregion

	#region SshClientException

	#endregion
}
