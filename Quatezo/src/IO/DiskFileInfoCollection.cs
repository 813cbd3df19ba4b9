using System;
using System.Runtime.Serialization;
using System.Security.Permissions;
using System.Collections;
using System.Collections.Generic;

namespace Quatezo.IO
{
    /// <summary>
    /// Represents a collection of <see cref="DiskFileInfo"/>.
    /// </summary>
    public class DiskFileInfoCollection : IFileInfoCollection, ICollection, ICollection<DiskFileInfo>, IEnumerable<DiskFileInfo>, IEnumerable
    {
        /// <summary>
        /// Also serves as the lock object and SyncRoot. Add and both Remove overloads lock it.
        /// Clear, Contains, CopyTo, the indexer and enumeration do not, and IsSynchronized reports
        /// false, so a caller enumerating while another thread adds should lock SyncRoot.
        /// </summary>
        readonly ArrayList _list;
        /// <summary>
        /// Total count of items without search filter.
        /// </summary>
        internal int _unfilteredCount;

        /// <summary>
        /// Initializes a new instance of the <see cref="DiskFileInfoCollection"/> class.
        /// <remarks>It is used by <see cref="FileSystem.ListDirectory(string)"/>.</remarks>
        /// </summary>
        public DiskFileInfoCollection()
        {
            _list = new ArrayList();
        }

        /// <summary>
        /// Adds the specified item to the collection.
        /// </summary>
        /// <param name="item">A <see cref="DiskFileInfo"/> to add to the collection.</param>
        public void Add(DiskFileInfo item)
        {
            lock (_list)
            {
                // Checked inside the lock; Add never stores a null item.
                if (item == null)
                {
                    throw new ArgumentNullException("item");
                }
                _list.Add(item);
            }
        }

        /// <summary>
        /// Removes all items from the collection.
        /// </summary>
        public void Clear()
        {
            _list.Clear();
        }

        /// <summary>
        /// Determines whether the specified item is in the collection.
        /// </summary>
        /// <param name="item">A <see cref="DiskFileInfo"/> in the collection.</param>
        /// <returns>true if item is in the collection; otherwise false.</returns>
        public bool Contains(DiskFileInfo item)
        {

            return _list.Contains(item);
        }

        /// <summary>
        /// Copies the items stored in the collection to an array, starting
        /// at a particular index in the destination array.
        /// </summary>
        /// <param name="array">The destination array.</param>
        /// <param name="index">The zero-based index in array at which you want the copy operation to begin.</param>
        public void CopyTo(Array array, int index)
        {
            _list.CopyTo(array, index);
        }

        /// <summary>
        /// Copies the items stored in the collection to an array, starting
        /// at a particular index in the destination array.
        /// </summary>
        /// <param name="array">The destination array.</param>
        /// <param name="index">The zero-based index in array at which you want the copy operation to begin.</param>
        public void CopyTo(DiskFileInfo[] array, int index)
        {
            _list.CopyTo(array, index);
        }

        /// <summary>
        /// Gets an enumerator that can iterate through the collection.
        /// </summary>
        /// <returns>An <see cref="IEnumerator"/> for the entire <see cref="DiskFileInfoCollection"/>.</returns>
        public IEnumerator GetEnumerator()
        {
            return _list.GetEnumerator();
        }

        bool ICollection<DiskFileInfo>.Remove(DiskFileInfo item)
        {
            lock (_list)
            {
                // Unlike the public Remove, this interface version returns false for null or
                // absent items instead of throwing.
                if (item == null)
                {
                    return false;
                }
                if (!_list.Contains(item))
                {
                    return false;
                }
                // ArrayList.Remove removes the first item equal to the given one.
                _list.Remove(item);
                return true;
            }
        }

        IEnumerator<DiskFileInfo> IEnumerable<DiskFileInfo>.GetEnumerator()
        {
            // Wraps the non-generic enumerator so the collection can be used as
            // IEnumerable<DiskFileInfo>.
            return EnumHelper.ToEnumerator<DiskFileInfo>(GetEnumerator());
        }

        /// <summary>
        /// Gets an enumerator that can iterate through the collection.
        /// </summary>
        /// <param name="index">The zero-based index in the source ArrayList at which the range starts. </param>
        /// <param name="count">The number of elements in the range. </param>
        /// <returns>An <see cref="IEnumerator"/> that iterates through the <see cref="DiskFileInfoCollection"/>.</returns>
        public IEnumerator GetEnumerator(int index, int count)
        {
            // ArrayList throws if the index and count do not fit the list.
            return _list.GetEnumerator(index, count);
        }

        /// <summary>
        /// Performs the specified action when the collection is serialized.
        /// </summary>
        /// <param name="info">A <see cref="SerializationInfo"/> containing the serialized data for the collection.</param>
        /// <param name="context">A <see cref="StreamingContext"/> describing the source of the serialized data.</param>
        [SecurityPermission(SecurityAction.Demand, SerializationFormatter = true)]
        public void GetObjectData(SerializationInfo info, StreamingContext context)
        {
            if (info == null)
            {
                throw new ArgumentNullException("info");
            }
            // Only the item list is written; _unfilteredCount is not.
            info.AddValue("itemList", _list);
        }

        /// <summary>
        /// Removes the specified item from the collection.
        /// </summary>
        /// <param name="item">A <see cref="DiskFileInfo"/> to remove from the collection.</param>
        public void Remove(DiskFileInfo item)
        {
            lock (_list)
            {
                if (item == null)
                {
                    throw new ArgumentNullException("item");
                }

                if (!_list.Contains(item))
                {
                    throw new ArgumentException("DiskFileInfoCollection does not contain the item.");
                }
                _list.Remove(item);
            }
        }

        /// <summary>
        /// Removes the <see cref="DiskFileInfo"/> from the collection at the specified index.
        /// </summary>
        /// <param name="index">The zero-based index of the item to remove.</param>
        public void Remove(int index)
        {
            lock (_list)
            {
                if (index < 0 || index >= _list.Count)
                {
                    throw new ArgumentOutOfRangeException("index", index, "Argument is out of range of valid values.");
                }
                // Re-enters the lock through Remove(DiskFileInfo), which is allowed for the same
                // thread. Removal goes by equality, so if an equal item sits earlier in the list,
                // that earlier one is removed.
                Remove((DiskFileInfo)_list[index]);
            }
        }


        /// <summary>
        /// Gets a value indicating the number of items in the collection.
        /// </summary>
        public int Count
        {
            get
            {
                return _list.Count;
            }
        }

        int IFileInfoCollection.UnfilteredCount
        {
            get
            {
                // Set by the listing code and independent of Count; Add and Remove do not change
                // it.
                return _unfilteredCount;
            }
        }

        /// <summary>
        /// Gets a value indicating whether the collection is synchronized (thread safe).
        /// </summary>
        public bool IsSynchronized
        {
            get
            {
                return false;
            }
        }

        /// <summary>
        /// Gets a <see cref="DiskFileInfo"/> in the collection.
        /// </summary>
        public DiskFileInfo this[int index]
        {
            get
            {
                return (DiskFileInfo)_list[index];
            }
        }

        /// <summary>
        /// Gets an object that can be used to synchronize access to the collection.
        /// </summary>
        public object SyncRoot
        {
            get
            {
                return _list;
            }
        }

        bool ICollection<DiskFileInfo>.IsReadOnly
        {
            get
            {
                return false;
            }
        }
    }

}
