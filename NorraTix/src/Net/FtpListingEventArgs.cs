using System;


namespace NorraTix.Net
{
	/// <summary>
	///  Provides data for FTP listing events.
	/// </summary>
	[Serializable]
	public class FtpListingEventArgs : EventArgs
	{
		/// <summary>
		/// Cancel stops the whole listing, while Skip drops only the current line; both start
		/// false.
		/// </summary>
		bool cancel;

		bool skip;

		/// <summary>
		/// A handler may replace the parsed entry, and the listing then uses the replacement.
		/// </summary>
		FtpFileInfo file;

		readonly FtpListingCommand listingCommand;

		readonly string rawData;


		internal FtpListingEventArgs(FtpListingCommand listingCommand, string rawData, FtpFileInfo file)
		{
			this.listingCommand = listingCommand;
			this.rawData = rawData;
			this.file = file;
		}


		/// <summary>
		///  Gets or sets a bool value indicating whether to cancel the listing method.
		/// </summary>
		public bool Cancel
		{
			get
			{
				return cancel;
			}
			set
			{
				cancel = value;
			}
		}


		/// <summary>
		///  Gets or sets a value indicating whether to cancel the current line of listing data.
		/// </summary>
		/// <value>
		///  True if the line should be cancelled, otherwise false.
		/// </value>
		public bool Skip
		{
			get
			{
				return skip;
			}
			set
			{
				skip = value;
			}
		}


		/// <summary>
		///  Gets or sets the parsed file information.
		/// </summary>
		public FtpFileInfo File
		{
			get
			{
				return file;
			}
			set
			{
				file = value;
			}
		}


		/// <summary>
		///  Gets the raw data retrieved from the server.
		/// </summary>
		/// <value>
		///  Raw string data to parse.
		/// </value>
		public string RawData
		{
			get
			{
				return rawData;
			}
		}


		/// <summary>
		///  Gets the FTP command that generated the listing data.
		/// </summary>
		/// <value>
		///  A <see cref="FtpListingCommand"/> value.
		/// </value>
		public FtpListingCommand ListingCommand
		{
			get
			{
				return listingCommand;
			}
		}
	}
}
