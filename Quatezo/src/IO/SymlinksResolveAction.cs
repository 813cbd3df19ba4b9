namespace Quatezo.IO
{
	/// <summary>
	/// Follow is 0, so an unset value follows links.
	/// </summary>
	public enum SymlinksResolveAction
	{
		Follow,
		Skip,
		Confirm,
		/// <summary>
		/// Follows links without asking.
		/// </summary>
		DoNothing = Follow,
		Ignore = Skip
	}
}
