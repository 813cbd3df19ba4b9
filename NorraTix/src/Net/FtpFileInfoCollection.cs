using System;
using System.Collections;
using System.Collections.Generic;
using System.Runtime.Serialization;
using Quatezo.IO;


namespace NorraTix.Net
{
	/// <summary>
	///  Allows encapsulation of a collection of <see cref="FtpFileInfo"/> objects.
	/// </summary>
	[Serializable]
	public class FtpFileInfoCollection : IFileInfoCollection, ICollection<FtpFileInfo>, ISerializable
	{
		static NameComparer defaultComparer;

		/// <summary>
		/// The list holds the order and the hash indexes items by Name. Every change must update
		/// both, or lookup by name and enumeration will disagree.
		/// </summary>
		readonly ArrayList itemList;

		readonly Hashtable itemHash;

		/// <summary>
		/// Count of listing entries before filtering; it is set by code outside this class.
		/// </summary>
		internal int unfilteredCount;


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfoCollection"/> class.
		/// </summary>
		public  FtpFileInfoCollection()
		{
			itemHash = new Hashtable();
			itemList = new ArrayList();
		}

		class NameComparer : IComparer
		{
			#region IComparer Members

			/// <summary>
			/// Culture-sensitive and case-sensitive ordinal-free comparison by Name only; it throws
			/// if the list holds anything other than FtpFileInfo.
			/// </summary>
			public int Compare(object x, object y)
			{
				return string.Compare(((FtpFileInfo)x).Name, ((FtpFileInfo)y).Name);
			}
			#endregion
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfoCollection"/> class and generates <see cref="FtpFileInfo"/>
		///  instances by parsing a list string array.
		/// </summary>
		/// <param name="rawList">
		///  A string array of raw data values to parse.
		/// </param>
		public FtpFileInfoCollection(string[] rawList): this(rawList, FtpListingCommand.List)
		{
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfoCollection"/> class and generates <see cref="FtpFileInfo"/>
		///  instances by parsing a list string array.
		/// </summary>
		/// <param name="rawList">
		///  A string array of raw data values to parse.
		/// </param>
		/// <param name="listingType">
		///  The type of listing.
		/// </param>
		public FtpFileInfoCollection(string[] rawList, FtpListingCommand listingType): this()
		{
			if (rawList == null)
			{
				throw new ArgumentNullException("rawList");
			}

			var itemParser = new FtpListingCollector(this, listingType);
			for (int i = 0; i < rawList.Length; ++i)
			{
				itemParser.ProcessLine(rawList[i]);
			}
			itemParser.GetFileList();
		}


		FtpFileInfoCollection(ArrayList itemList, Hashtable itemHash)
		{
			this.itemHash = itemHash;
			this.itemList = itemList;
		}


		/// <summary>
		///  Initializes a new instance of the <see cref="FtpFileInfoCollection"/> class with serialized data.
		/// </summary>
		/// <param name="info">
		///  The serialized data.
		/// </param>
		/// <param name="context">
		///  The source and destination of the serialized stream.
		/// </param>
		public FtpFileInfoCollection(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}
			itemHash = new Hashtable();
			itemList = new ArrayList();
			// The hash is rebuilt from the list, because only the list is written to the stream.
			itemHash = new Hashtable();
			itemList = (ArrayList)info.GetValue("itemList", typeof(ArrayList));
			for (int i = 0; i < itemList.Count; ++i)
			{
				FtpFileInfo item = (FtpFileInfo)itemList[i];
				// Items that share a name are all kept in the list, but only the first one is
				// indexed by name.
				if (!itemHash.Contains(item.Name))
				{
					itemHash.Add(item.Name, item);
				}
			}
		}


		/// <summary>
		///  Adds an <see cref="FtpFileInfo"/> to the <see cref="FtpFileInfoCollection"/>.
		/// </summary>
		/// <param name="item">
		///  A <see cref="FtpFileInfo"/> instance.
		/// </param>
		public void Add(FtpFileInfo item)
		{
			lock (itemList)
			{
				if (item == null)
				{
					throw new ArgumentNullException("item");
				}
				if (itemHash.Contains(item.Name))
				{
					throw new ArgumentException(string.Format("The list already contains '{0}'.", item.Name));
				}
				itemList.Add(item);
				itemHash.Add(item.Name, item);
			}
		}


		/// <summary>
		/// Unlike Add, a duplicate name is skipped silently and no lock is taken, so the caller
		/// must keep other threads out.
		/// </summary>
		internal void AddIfAbsent(FtpFileInfo item)
		{
			if (!itemHash.Contains(item.Name))
			{
				itemList.Add(item);
				itemHash.Add(item.Name, item);
			}
		}


		/// <summary>
		///  Creates a shallow copy of the <see cref="FtpFileInfoCollection"/>.
		/// </summary>
		/// <returns>
		///  A shallow copy of the <see cref="FtpFileInfoCollection"/>.
		/// </returns>
		public FtpFileInfoCollection Clone()
		{
			// Both the list and the index are copied, so adding or removing in the clone leaves
			// this collection unchanged; the FtpFileInfo objects are shared.
			return new FtpFileInfoCollection((ArrayList)itemList.Clone(), (Hashtable)itemHash.Clone());
		}


		/// <summary>
		///  Removes all of the contents of the <see cref="FtpFileInfoCollection"/>.
		/// </summary>
		public void Clear()
		{
			itemList.Clear();
			itemHash.Clear();
		}


		/// <summary>
		///  Determines whether the collection contains a specific element.
		/// </summary>
		/// <param name="item">
		///  A <see cref="FtpFileInfo"/> value.
		/// </param>
		/// <returns>
		///  True if the collection contains the element, otherwise false.
		/// </returns>
		public bool Contains(FtpFileInfo item)
		{
			// Checks the list by object equality, not by name; another instance with the same name
			// is not counted as contained.
			return itemList.Contains(item);
		}


		/// <summary>
		///  Copies the entire collection to a compatible one-dimensional array, starting at the specified index of the
		///  target array.
		/// </summary>
		/// <param name="array">
		///  The target array.
		/// </param>
		/// <param name="index">
		///  The index to start at.
		/// </param>
		public void CopyTo(FtpFileInfo[] array, int index)
		{
			itemList.CopyTo(array, index);
		}


		/// <summary>
		///  Copies the entire collection to a compatible one-dimensional array, starting at the specified index of the
		///  target array.
		/// </summary>
		/// <param name="array">
		///  The target array.
		/// </param>
		/// <param name="index">
		///  The index to start at.
		/// </param>
		public void CopyTo(Array array, int index)
		{
			itemList.CopyTo(array, index);
		}


		/// <summary>
		///  Returns an enumerator that can iterate through the <see cref="FtpFileInfoCollection"/>.
		/// </summary>
		/// <returns>
		///  An <see cref="IEnumerator"/> for the collection.
		/// </returns>
		public IEnumerator GetEnumerator()
		{
			return itemList.GetEnumerator();
		}


		/// <summary>
		///  Returns an enumerator that can iterate through the <see cref="FtpFileInfoCollection"/>.
		/// </summary>
		/// <param name="index">
		///  Start index.
		/// </param>
		/// <param name="count">
		///  Number of items.
		/// </param>
		/// <returns>
		///  An <see cref="IEnumerator"/> for the collection.
		/// </returns>
		public IEnumerator GetEnumerator(int index, int count)
		{
			return itemList.GetEnumerator(index, count);
		}


		/// <summary>
		///  Filters the <see cref="FtpFileInfoCollection"/> by extracting the <see cref="FtpFileInfo"/> elements filtered
		///  by the specified <see cref="SearchCondition"/>.
		/// </summary>
		/// <param name="searchConditions">
		///  The file search conditions.
		/// </param>
		/// <returns>
		///  A <see cref="FtpFileInfo"/> array.
		/// </returns>
		public FtpFileInfo[] Filter(SearchCondition searchConditions)
		{
			var matches = new List<FtpFileInfo>();
			foreach (FtpFileInfo item in itemList)
			{
				if (searchConditions == null || searchConditions.Matches(item))
				{
					matches.Add(item);
				}
			}
			return matches.ToArray();
		}


		/// <summary>
		///  Gets the serialized data for the object.
		/// </summary>
		/// <param name="info">
		///  An empty stream to convert to a serial format.
		/// </param>
		/// <param name="context">
		///  The source and destination of the serialized stream associated with the object.
		/// </param>
		public void GetObjectData(SerializationInfo info, StreamingContext context)
		{
			if (info == null)
			{
				throw new ArgumentNullException("info");
			}
			info.AddValue("itemList", itemList);
		}


		/// <summary>
		///  Iterates through the collection and sums up the size of all files in the list.
		/// </summary>
		/// <returns>
		///  A value representing the total number of bytes in the file list.
		/// </returns>
		public long GetTotalSize()
		{
			long totalSize;

			lock (itemList)
			{
				totalSize = 0;
				for (int i = 0; i < itemList.Count; ++i)
				{
					FtpFileInfo fileInfo = (FtpFileInfo)itemList[i];
					// Only plain files count; directories and symlinks add nothing whatever size
					// they report. An empty list gives 0.
					if (fileInfo.IsFile)
					{
						totalSize += fileInfo.Length;
					}
				}
				return totalSize;
			}
		}


		/// <summary>
		///  Removes the specified <see cref="FtpFileInfo"/> from the collection.
		/// </summary>
		/// <param name="item">
		///  The item to remove.
		/// </param>
		public void Remove(FtpFileInfo item)
		{
			lock (itemList)
			{
				if (item == null)
				{
					throw new ArgumentNullException("item");
				}
				// The item is found by reference in the list, then its name is removed from the
				// index; if the index held a different item under that name, that entry is dropped
				// too.
				if (!itemList.Contains(item))
				{
					throw new ArgumentException("The list does not contain the item.");
				}
				itemList.Remove(item);
				itemHash.Remove(item.Name);
			}
		}


		/// <summary>
		///  Removes the element at the specified index.
		/// </summary>
		/// <param name="index">
		///  The index of the element to remove.
		/// </param>
		public void Remove(int index)
		{
			lock (itemList)
			{
				if (index < 0 || index >= itemList.Count)
				{
					throw new ArgumentOutOfRangeException("index", index, "Argument is out of range of valid values.");
				}
				// The lock can be taken again by the same thread, because Monitor is reentrant.
				this.Remove((FtpFileInfo)itemList[index]);
			}
		}


		/// <summary>
		///  Removes a <see cref="FtpFileInfo"/> item with a specified name from the collection.
		/// </summary>
		/// <param name="name">
		///  The name of the file.
		/// </param>
		public void Remove(string name)
		{
			lock (itemList)
			{
				if (name == null)
				{
					throw new ArgumentNullException("name");
				}
				FtpFileInfo itemInfo = (FtpFileInfo)itemHash[name];
				if (itemInfo == null)
				{
					throw new ArgumentException(string.Format("The list does not contain file '{0}'.", name));
				}
				itemList.Remove(itemInfo);
				itemHash.Remove(name);
			}
		}


		/// <summary>
		/// The ICollection version returns false for null or missing items where the public Remove
		/// throws.
		/// </summary>
		bool ICollection<FtpFileInfo>.Remove(FtpFileInfo item)
		{
			lock (itemList)
			{
				if (item == null)
				{
					return false;
				}
				if (!itemList.Contains(item))
				{
					return false;
				}
				itemList.Remove(item);
				itemHash.Remove(item.Name);
				return true;
			}
		}

		IEnumerator<FtpFileInfo> IEnumerable<FtpFileInfo>.GetEnumerator()
		{
			return EnumeratorAdapter.As<FtpFileInfo>(GetEnumerator());
		}


		/// <summary>
		///  Sorts the elements in the entire collection using the default comparer.
		/// </summary>
		public void Sort()
		{
			lock (itemList)
			{
				// The shared comparer is created lazily without a lock, so two threads may each
				// build one; either one gives the same ordering.
				if (defaultComparer == null)
				{
					defaultComparer = new NameComparer();
				}
				itemList.Sort(defaultComparer);
			}
		}


		/// <summary>
		///  Sorts the elements in the entire collection using the specified comparer.
		/// </summary>
		/// <param name="comparer">
		///  An <see cref="IComparer"/> object to use when comparing.
		/// </param>
		public void Sort(IComparer comparer)
		{
			// A null comparer means sort by name.
			if (comparer == null)
			{
				if (defaultComparer == null)
				{
					defaultComparer = new NameComparer();
				}
				comparer = defaultComparer;
			}
			lock (itemList)
			{
				itemList.Sort(comparer);
			}
		}


		/// <summary>
		///  Sorts the elements in a range of elements in the collection using the specified comparer.
		/// </summary>
		/// <param name="index">
		///  The zero-based starting index of the range to sort.
		/// </param>
		/// <param name="count">
		///  The length of the range to sort.
		/// </param>
		/// <param name="comparer">
		///  An <see cref="IComparer"/> object to use when comparing.
		/// </param>
		public void Sort(int index, int count, IComparer comparer)
		{
			if (comparer == null)
			{
				if (defaultComparer == null)
				{
					defaultComparer = new NameComparer();
				}
				comparer = defaultComparer;
			}
			lock (itemList)
			{
				itemList.Sort(index, count, comparer);
			}
		}


		/// <summary>
		///  Gets a value indicating the number of elements contained in the collection.
		/// </summary>
		/// <value>
		///  The number of files in the collection.
		/// </value>
		public int Count
		{
			get
			{
				return itemList.Count;
			}
		}


		/// <summary>
		///  Gets an <see cref="FtpFileInfo"/> value at a specified index in the collection.
		/// </summary>
		public FtpFileInfo this[int i]
		{
			get
			{
				return (FtpFileInfo)itemList[i];
			}
		}


		/// <summary>
		///  Gets an <see cref="FtpFileInfo"/> value representing the file with a specified name in the collection.
		/// </summary>
		public FtpFileInfo this[string name]
		{
			get
			{
				// Returns null for an unknown name instead of throwing.
				return (FtpFileInfo)itemHash[name];
			}
		}

		bool ICollection<FtpFileInfo>.IsReadOnly
		{
			get
			{
				return false;
			}
		}

		int IFileInfoCollection.UnfilteredCount
		{
			get
			{
				return unfilteredCount;
			}
		}
		#region ICollection Members

		bool ICollection.IsSynchronized
		{
			get
			{
				return false;
			}
		}


		/// <summary>
		///  Gets the object to synchronize on when synchronizing.
		/// </summary>
		public virtual object SyncRoot
		{
			get
			{
				// This is the same object the collection methods lock on, so outside code that
				// locks SyncRoot is kept in order with Add, Remove and Sort.
				return itemList;
			}
		}
		#endregion
	}
}
