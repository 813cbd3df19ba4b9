using System.Security.Cryptography;

using Quatezo.IO;
using Quatezo.IO.Compression;
using Quatezo.Security.Cryptography;
using Quatezo.Collections;

namespace Quatezo.Net
{
	#region Extension methods

	#endregion

	#region SshExtendedDataService

	#endregion
}
