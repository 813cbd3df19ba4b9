namespace Quatezo.Net
{
	#region SshBufferedWriter

	#endregion
}
