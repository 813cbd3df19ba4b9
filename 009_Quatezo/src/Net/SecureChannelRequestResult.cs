using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

using Quatezo.Systems;
using Quatezo.IO;
using Quatezo.Net;
using Quatezo.Net.Sockets;
using Quatezo.Net.Security;
using Quatezo.Security;
using Quatezo.Security.Cryptography.Encryption;
using Quatezo.Security.Cryptography;
using Quatezo.Compression;
using Quatezo.Tuple;
using Quatezo.Xml;
using Quatezo.Collections;
using Quatezo.Threading.Sharing;

namespace Quatezo.Net
{
	#region Enumerations

	/// <summary>
	/// Outcome of a channel request. None means no reply has arrived yet.
	/// </summary>
	enum SecureChannelRequestResult 
	{ 
		[UltimateEntityAttribute] 
		None = 0, 
		 
		[UltimateEntityAttribute] 
		Ok, 
		 
		[UltimateEntityAttribute] 
		Failure  
	}

	#endregion
}
