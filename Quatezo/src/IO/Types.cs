namespace Quatezo.IO
{
	using System;

	public enum RemoteFileSystemState
	{
		Disconnected,
		Connecting,
		Connected,
		Idle,
		Sending,
		Reading,
		Processing,
		Disposed,
		Aborting,
		// The names other callers use, as aliases: an open connection that is ready for the next
		// command is Connected, a closed one Disconnected.
		Ready = Connected,
		Authenticated = Connected,
		ConnectedAndAuthenticated = Connected,
		ConnectedButNotAuthenticated = Connected,
		Transmitting = Reading,
		Unconnected = Disconnected,
		Uninitialized = Disconnected,
		Closed = Disconnected,
	}

	public delegate void RemoteFileSystemStateChangedEventHandler(object sender, RemoteFileSystemStateChangedEventArgs e);

	public enum RemoteServerOs
	{
		Unknown,
		Windows,
		Unix,
		Auto = Unknown,
		Default = Unknown,
	}

	[Flags]
	public enum SearchConditionFileTimeTypes
	{
		/// <summary>
		/// All is declared first but resolves to 7, the union of the three time flags below.
		/// </summary>
		All = Creation | LastAccess | LastWrite,
		Creation = 1,
		LastAccess = 2,
		LastWrite = 4,
	}

	[Flags]
	public enum SearchConditionFileTypes
	{
		/// <summary>
		/// Any is 255, so it covers File, Directory and Symlink plus every unnamed bit up to 128.
		/// </summary>
		Any = 255,
		/// <summary>
		/// FileOrDirectory is 3 and leaves out Symlink.
		/// </summary>
		FileOrDirectory = File | Directory,
		/// <summary>
		/// None is zero, so a HasFlag test against it is always true.
		/// </summary>
		None = 0,
		Directory = 2,
		File = 1,
		Symlink = 4,
	}

	public enum CanGetStreamResult
	{
		/// <summary>
		/// Can get a stream to the item.
		/// </summary>
		Yes,

		/// <summary>
		/// Cannot get a stream to the item.
		/// </summary>
		No,

		/// <summary>
		/// Can get a stream to the item, but file older than target item.
		/// </summary>
		TargetFirst,

		/// <summary>
		/// A stream is had while a file is transferred: the file system's own transfer goes first.
		/// </summary>
		CanBeTrueWhenTransfering = TargetFirst,
		TrueForFile = TargetFirst,
	}

	public enum SearchConditionResult
	{
		/// <summary>
		/// Condition is met.
		/// </summary>
		Yes,

		/// <summary>
		/// Condition is not met.
		/// </summary>
		No,

		/// <summary>
		/// Out of scope -- item is outside bounds of condition -- so don't continue search.
		/// </summary>
		OutOfScope,
	}

	public delegate void SyncAppliedChangeEventHandler(object sender, SyncAppliedChangeEventArgs e);

	public delegate void SyncApplyingChangeEventHandler(object sender, SyncApplyingChangeEventArgs e);

	public enum SyncChangeType
	{
		Create,
		Update,
		Delete,
		Rename,
		NewFile = Create,
		Overwrite = Update,
		/// <summary>
		/// The master no longer holds the file: it is deleted.
		/// </summary>
		NewerFile = Delete,
	}

	public delegate void SyncSkippedChangeEventHandler(object sender, SyncSkippedChangeEventArgs e);
}
