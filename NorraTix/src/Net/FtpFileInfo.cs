using System;
using System.IO;
using System.Reflection;
using Quatezo.IO;

using Attributes = System.IO.FileAttributes;


namespace NorraTix.Net
{
	/// <summary>
	///  Represents information on a FTP file, directory or symlink.
	/// </summary>
	[Serializable]
	public class FtpFileInfo : IFileInfo
	{
		string name;

		readonly DateTime lastModified;

		readonly long size;

		readonly string symlinkPath;

		FtpFileOs os;

		readonly FtpFileType type;

		readonly string group;

		/// <summary>
		/// Raw permission string as received, or null; FilePermissionsEnum holds the parsed flags.
		/// </summary>
		readonly string permempty;

		readonly FtpFilePermissions permissions;

		readonly string owner;

		readonly FileAttributes attributes;

		readonly FileSystem fileSystem;

		readonly string rawData;

		string fullName;


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfo"/> class with specified filename, full name, size, type
		///  and last modified time.
		/// </summary>
		/// <param name="fileSystem">
		///  The <see cref="IFileSystem"/> from which this file originates.
		/// </param>
		/// <param name="fullName">
		///  The full path of the file.
		/// </param>
		/// <param name="filename">
		///  The file name.
		/// </param>
		/// <param name="size">
		///  The size in bytes.
		/// </param>
		/// <param name="type">
		///  The FTP file type.
		/// </param>
		/// <param name="lastWriteTime">
		///  Timestamp of last modification.
		/// </param>
		public FtpFileInfo(Ftp fileSystem, string fullName, string filename, long size, FtpFileType type, DateTime lastWriteTime)
			: this(fileSystem, fullName, filename, size, type, lastWriteTime, null, null, null, null)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfo"/> class with specified filename, full name, size, type
		///  and last modified time.
		/// </summary>
		/// <param name="fileSystem">
		///  The <see cref="IFileSystem"/> from which this file originates.
		/// </param>
		/// <param name="fullName">
		///  The full path of the file.
		/// </param>
		/// <param name="filename">
		///  The file name.
		/// </param>
		/// <param name="size">
		///  The size in bytes.
		/// </param>
		/// <param name="type">
		///  The FTP file type.
		/// </param>
		/// <param name="lastModified">
		///  Timestamp of last modification.
		/// </param>
		/// <param name="symlinkPath">
		///  Destination path in case of a symbolic link. Must be non-null if type is <see cref="FtpFileType.Symlink"/>.
		/// </param>
		/// <param name="group">
		///  The file group.
		/// </param>
		/// <param name="owner">
		///  The file owner.
		/// </param>
		/// <param name="permissions">
		///  The file permissions.
		/// </param>
		public FtpFileInfo (Ftp fileSystem, string fullName, string filename, long size, FtpFileType type, DateTime lastModified, string symlinkPath, string group, string owner, string permissions)
		{
			this.fileSystem = fileSystem;
			this.os = FtpFileOs.Unknown;
			if (filename == null)
			{
				throw new ArgumentNullException("filename");
			}
			if (filename.Length == 0)
			{
				throw new ArgumentException("File name cannot be empty.", "filename");
			}
			if (fullName == null)
			{
				throw new ArgumentNullException("fullName");
			}
			if (fullName.Length == 0)
			{
				throw new ArgumentException("Full name cannot be empty.", "fullName");
			}
			if (symlinkPath != null && symlinkPath.Length == 0)
			{
				throw new ArgumentException("Symlink path cannot be empty.", "symlinkPath");
			}
			if (size < 0L)
			{
				throw new ArgumentOutOfRangeException("size", size, "Argument is out of range of valid values.");
			}
			// Rejects integer values cast to FtpFileType that the enum does not define.
			if (!Enum.IsDefined(typeof(FtpFileType), type))
			{
				throw new ArgumentOutOfRangeException("type", type, "Argument is out of range of valid values.");
			}
			// A symlink must carry its destination; other types may leave symlinkPath null, but an
			// empty string is always rejected.
			if (type == FtpFileType.Symlink && symlinkPath == null)
			{
				throw new ArgumentNullException("symlinkPath");
			}
			this.name = filename;
			this.fullName = fullName;
			this.size = size;
			this.type = type;
			this.lastModified = lastModified;
			this.symlinkPath = symlinkPath;
			this.owner = owner;
			this.group = group;
			// The raw permission text is kept as given, even when it cannot be parsed into flags.
			this.permempty = permissions;
			if (!string.IsNullOrEmpty(permissions))
			{
				// A string shorter than ten characters throws IndexOutOfRange part way through;
				// the empty catch drops it, and permissions stays None because the partial value
				// is never assigned.
				try
				{
					int perm = 0;
					// Reads a Unix mode string such as "-rwxr-x---": index 0 is the type
					// character, then three triplets for owner, group and others. Each triplet
					// takes its own 4-bit nibble, so owner r is 0x400 and others x is 0x001;
					// "-rwxr-x---" gives 0x750.
					for (int i = 0; i < 3; ++i)
					{
						if (permissions[i * 3 + 1] == 'r')
						{
							perm |= 4 << ((2 - i) * 4);
						}
						if (permissions[i * 3 + 2] == 'w')
						{
							perm |= 2 << ((2 - i) * 4);
						}
						if (permissions[i * 3 + 3] == 'x')
						{
							perm |= 1 << ((2 - i) * 4);
						}
					}
					this.permissions = (FtpFilePermissions)perm;
				}
				catch
				{
				}
			}
			// Directory is the only attribute added, on top of Normal; symlinks and files keep
			// Normal alone.
			this.attributes = Attributes.Normal;
			if (IsDirectory)
			{
				this.attributes |= Attributes.Directory;
			}
		}


		/// <summary>
		/// Parser constructor: the full name starts as the placeholder "!" to pass the non-empty
		/// check and is expected to be set later through FullName or UpdateFullName. currentDir is
		/// not used here.
		/// </summary>
		internal FtpFileInfo(Ftp fileSystem, string rawData, FtpFileOs os, string currentDir, string name, long size, FtpFileType type, DateTime lastModified, string destination, string group, string owner, string permissions)
			: this(fileSystem, "!", name, size, type, lastModified, destination, group, owner, permissions)
		{
			this.os = os;
			this.rawData = rawData;
		}


		/// <summary>
		///  Parses an FTP LIST-command raw data line and generates a <see cref="FtpFileInfo"/> instance with the contained
		///  information.
		/// </summary>
		/// <param name="fileSystem">
		///  The import file system.
		/// </param>
		/// <param name="data">
		///  The LIST raw data string to parse.
		/// </param>
		/// <returns>
		///  A <see cref="FtpFileInfo"/> instance containing the parsed information.
		/// </returns>
		internal static FtpFileInfo FromListing(Ftp fileSystem, string data)
		{
			return FromListing(fileSystem, data, FtpListingCommand.List);
		}


		/// <summary>
		///  Parses an FTP raw listing data line and generates a <see cref="FtpFileInfo"/> instance with the contained
		///  information.
		/// </summary>
		/// <param name="fileSystem">
		///  The import file system.
		/// </param>
		/// <param name="data">
		///  The raw data string to parse.
		/// </param>
		/// <param name="listingCommand">
		///  The type of FTP command that generated the file list raw data.
		/// </param>
		/// <returns>
		///  A <see cref="FtpFileInfo"/> instance containing the parsed information.
		/// </returns>
		internal static FtpFileInfo FromListing(Ftp fileSystem, string data, FtpListingCommand listingCommand)
		{
			return FtpListParser.ParseListing(fileSystem, data, listingCommand);
		}
		#region IFileInfo Members

		/// <summary>
		///  Determines whether the <see cref="FtpFileInfo"/> file information matches a specified <see cref="String"/> name.
		/// </summary>
		/// <param name="pattern">
		///  The search string.
		/// </param>
		/// <returns>
		///  True if the file matches the string, otherwise false.
		/// </returns>
		public bool Matches(string pattern)
		{
			// This overload always ignores case.
			return Quatezo.Wildcard.Match(pattern, Name, true);
		}


		/// <summary>
		///  Determines whether the <see cref="FtpFileInfo"/> file information matches a specified <see cref="String"/> name.
		/// </summary>
		/// <param name="pattern">
		///  The search string.
		/// </param>
		/// <param name="ignoreCase">
		///  Value indicating whether to ignore case or not.
		/// </param>
		/// <returns>
		///  True if the file matches the string, otherwise false.
		/// </returns>
		public bool Matches(string pattern, bool ignoreCase)
		{
			return Quatezo.Wildcard.Match(pattern, Name, ignoreCase);
		}


		/// <summary>
		///  Determines whether the <see cref="FtpFileInfo"/> file information matches a specified
		/// <see cref="SearchCondition"/> expression.
		/// </summary>
		/// <param name="conditions">
		///  The search expression to search for.
		/// </param>
		/// <returns>
		///  True if the file matches the expression, otherwise false.
		/// </returns>
		public bool Matches(SearchCondition conditions)
		{
			// A null condition matches every item.
			return conditions == null || conditions.Matches(this);
		}
		#endregion

		#region IFileSystemItem members

		/// <summary>
		///  Gets a value indicating whether the file is a directory.
		/// </summary>
		public bool IsDirectory
		{
			get
			{
				return type == FtpFileType.Directory;
			}
		}


		/// <summary>
		///  Gets a value indicating whether the file is a file.
		/// </summary>
		public bool IsFile
		{
			get
			{
				return type == FtpFileType.File;
			}
		}


		/// <summary>
		///  Gets a value indicating whether the file is a symbolic link.
		/// </summary>
		/// <value>
		///  True true if it is a symbolic link, otherwise false.
		/// </value>
		public bool IsSymlink
		{
			get
			{
				return type == FtpFileType.Symlink;
			}
		}


		/// <summary>
		///  Gets the Operating System type of the file.
		/// </summary>
		/// <value>
		///  A <see cref="FtpFileOs"/> value.
		/// </value>
		public FtpFileOs System
		{
			get
			{
				return os;
			}
			internal set
			{
				os = value;
			}
		}
		#endregion

		#region IPathItem Members

		/// <summary>
		///  Gets the time when the file was last modified.
		/// </summary>
		/// <value>
		///  A <see cref="DateTime"/> value.
		/// </value>
		public DateTime LastWriteTime
		{
			get
			{
				return lastModified;
			}
		}

		/// <summary>
		/// Listings carry only a modification time, so creation and access times throw instead of
		/// returning a made-up value.
		/// </summary>
		DateTime IFileInfo.CreationTime
		{
			get
			{
				throw new FileOperationException("The '{0}' operation is not supported.", FileOperationExceptionStatus.UnsupportedOperation);
			}
		}

		DateTime IFileInfo.LastAccessTime
		{
			get
			{
				throw new FileOperationException("The '{0}' operation is not supported.", FileOperationExceptionStatus.UnsupportedOperation);
			}
		}

		bool IFileInfo.IsArchiveItem
		{
			get
			{
				return false;
			}
		}


		/// <summary>
		///  Gets the path item name.
		/// </summary>
		/// <value>
		///  The file name.
		/// </value>
		public string Name
		{
			get
			{
				return name;
			}
		}


		/// <summary>
		///  Gets the fully qualified path name.
		/// </summary>
		/// <value>
		///  A string representing the full path name.
		/// </value>
		public string FullName
		{
			get
			{
				return fullName;
			}
			internal set
			{
				fullName = value;
			}
		}

		/// <summary>
		/// Keeps Name in step with the new path, because the collection's name index is keyed on
		/// Name.
		/// </summary>
		void IFileInfo.UpdateFullName(string value)
		{
			fullName = value;
			name = FileSystemPath.GetRemoteFileName(fullName);
		}


		/// <summary>
		///  Gets the <see cref="IFileSystem"/> containing the path item.
		/// </summary>
		/// <value>
		///  An <see cref="IFileSystem"/> object.
		/// </value>
		public FileSystem FileSystem
		{
			get
			{
				return fileSystem;
			}
		}


		/// <summary>
		///  Gets the <see cref="FileAttributes"/> containing information on the item on the file system.
		/// </summary>
		/// <value>
		///  A bit-wise <see cref="FileAttributes"/> value.
		/// </value>
		public Attributes Attributes
		{
			get
			{
				return attributes;
			}
		}
		#endregion

		/// <summary>
		///  Determines the length of the file in bytes.
		/// </summary>
		/// <value>
		///  File length in bytes.
		/// </value>
		public long Length
		{
			get
			{
				return size;
			}
		}


		/// <summary>
		///  Gets the destination of a symbolic link.
		/// </summary>
		/// <value>
		///  Link destination path.
		/// </value>
		public string SymlinkPath
		{
			get
			{
				return symlinkPath;
			}
		}


		/// <summary>
		///  Gets the type of the file.
		/// </summary>
		/// <value>
		///  A <see cref="FtpFileType"/> value.
		/// </value>
		public FtpFileType Type
		{
			get
			{
				return type;
			}
		}


		/// <summary>
		///  Gets the file group.
		/// </summary>
		/// <value>
		///  A string representing the file group.
		/// </value>
		public string Group
		{
			get
			{
				return group;
			}
		}


		/// <summary>
		///  Gets the raw data string containing information on the file.
		/// </summary>
		/// <value>
		///  A raw data string.
		/// </value>
		public string LongName
		{
			get
			{
				return rawData;
			}
		}


		/// <summary>
		///  Returns a string representation of the <see cref="FtpFileInfo"/> instance.
		/// </summary>
		/// <returns>
		///  A string respresentation.
		/// </returns>
		public override string ToString()
		{
			return name;
		}


		/// <summary>
		///  Gets the <see cref="String"/> representation of the Unix-based Ftp file permission flags, if Unix permissions
		///  are available.
		/// </summary>
		/// <value>
		///  A Unix-based Ftp file permission flags string.
		/// </value>
		public string FilePermissions
		{
			get
			{
				return permempty;
			}
		}


		/// <summary>
		///  Gets the FtpFilePermission file permission bit-field, if Unix permissions are available; otherwise
		/// FtpFilePermission.None.
		/// </summary>
		/// <value>
		///  A Unix-based Ftp file permission bit-field.
		/// </value>
		public FtpFilePermissions FilePermissionsEnum
		{
			get
			{
				return this.permissions;
			}
		}


		/// <summary>
		///  Gets the file owner.
		/// </summary>
		/// <value>
		///  A string representing the file owner or null if owner information is not available.
		/// </value>
		public string Owner
		{
			get
			{
				return owner;
			}
		}
	}
}
