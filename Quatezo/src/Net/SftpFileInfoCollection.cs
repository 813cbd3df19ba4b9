using System;
using System.Collections;
using Quatezo.IO;

namespace Quatezo.Net
{
    /// <summary>
    /// The items of an SFTP directory listing, in the order the server sent them.
    /// </summary>
    public class SftpFileInfoCollection : IFileInfoCollection
    {
        private readonly ArrayList _items = new ArrayList();

        /// <summary>
        /// The entries read, those that the search condition or a Listing handler left out
        /// included.
        /// </summary>
        internal int _unfilteredCount;

        public void Add(SftpFileInfo item)
        {
            if (item == null)
                throw new ArgumentNullException("item");
            _items.Add(item);
        }

        public int Count
        {
            get { return _items.Count; }
        }

        public int UnfilteredCount
        {
            get { return _unfilteredCount; }
        }

        public void CopyTo(Array array, int index)
        {
            _items.CopyTo(array, index);
        }

        public IEnumerator GetEnumerator()
        {
            return _items.GetEnumerator();
        }

        public object SyncRoot
        {
            get { return _items.SyncRoot; }
        }

        public bool IsSynchronized
        {
            get { return false; }
        }
    }
}
