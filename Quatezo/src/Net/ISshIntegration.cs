/*
 * Declares one member, StartIntegration, whose result comes back untyped as object.
 */
namespace Quatezo.Net
{
	public interface ISshIntegration
	{
		object StartIntegration();
	}
}
