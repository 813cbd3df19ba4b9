/*
 * SecureChannel.Request resets this to None before sending. Dispatch sets Ok or Failure on
 * CHANNEL_SUCCESS or CHANNEL_FAILURE, which ends the wait.
 */
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Security.Cryptography.X509Certificates;

using Quatezo.IO;
using Quatezo.Net;
using Quatezo.Security;
using Quatezo.Security.Cryptography;
using Quatezo.Compression;

namespace Quatezo.Net
{
	#region Enumerations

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
