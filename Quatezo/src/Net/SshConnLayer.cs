/*
 * Two layers, with Authentication numbered 1 right after Transport.
 */
namespace Quatezo.Net
{
	enum SshConnLayer
	{
		[UltimateEntityAttribute]
		Transport = 0,

		[UltimateEntityAttribute]
		Authentication		
	}

}
