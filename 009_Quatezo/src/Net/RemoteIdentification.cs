using System.Net.NetworkInformation;

namespace Quatezo.Net
{
	#region Ssh2IdentificationStringBuilder

	#endregion
}
