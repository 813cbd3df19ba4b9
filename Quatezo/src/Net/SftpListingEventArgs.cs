using System;

namespace Quatezo.Net
{
    /// <summary>
    /// Data of the Listing event: one listing line and its parsed item (null for the name
    /// listings). Skip leaves the item out, Cancel ends the listing.
    /// </summary>
    public class SftpListingEventArgs : EventArgs
    {
        private readonly string _rawData;
        private readonly SftpFileInfo _file;
        private bool _cancel;
        private bool _skip;

        internal SftpListingEventArgs(string rawData, SftpFileInfo file)
        {
            _rawData = rawData;
            _file = file;
        }

        public string RawData
        {
            get { return _rawData; }
        }

        public SftpFileInfo File
        {
            get { return _file; }
        }

        public bool Cancel
        {
            get { return _cancel; }
            set { _cancel = value; }
        }

        public bool Skip
        {
            get { return _skip; }
            set { _skip = value; }
        }
    }
}
