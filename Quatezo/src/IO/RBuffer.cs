using System;

using Quatezo;

namespace Quatezo.IO
{
	/// <summary>
	/// Implements a re-readable buffer.
	/// </summary>
	internal class RBuffer
	{
		/// <summary>
		/// Buffer for data storage.
		/// </summary>
		private readonly byte[] _buffer;

		/// <summary>
		/// Index of first element in buffer.
		/// </summary>
		private int _start;

		/// <summary>
		/// Count of used bytes in buffer.
		/// </summary>
		private int _used;

		/// <summary>
		/// Used to allow the public methods of this class to be executed by only one thread at a time.
		/// </summary>
		private readonly object _sync = new object();

		/// <summary>
		/// Initializes a new instance of the <see cref="RBuffer"/> class.
		/// </summary>
		public RBuffer(int length)
		{
			// Capacity is fixed here. Write throws rather than grows, so size it for the largest
			// amount that may sit unread.
			this._buffer = new byte[length];
		}

		/// <summary>
		/// Reads a sequence of bytes from the class and advances the position within the buffer by the 
		/// number of bytes read.
		/// </summary>
		public int Read(byte[] buffer, int offset, int count)
		{
			// Every member that reads or changes _start and _used takes this lock, so they always
			// stay consistent together.
			lock (this._sync)
			{
				// reset count to number of available bytes if buffer is too small
				count = Math.Min(count, this._used);

				// read nothing
				if (count == 0)
					return 0;

				// number of bytes from start of buffer (i.e. _start index) to end of buffer
				int end = this._buffer.Length - this._start;

				// number of bytes don't run past end of internal buffer
				if (count <= end)
				{
					// copy data
					Array.Copy(this._buffer, this._start, buffer, offset, count);
					// The modulo wraps _start back to 0 when a read ends exactly at the end of the
					// array. With capacity 8, start 5 and count 3, start becomes 0.
					this._start = (this._start + count) % this._buffer.Length;
				}
				else
				{
					// copy the data that are from start of buffer (i.e. _start index) to end of buffer
					Array.Copy(this._buffer, this._start, buffer, offset, end);
					// copy the data that are at the end of internal buffer
					this._start = count - end;
					// Wrapped read: with capacity 8, start 6 and count 5, end is 2, so two bytes
					// come from the tail, then three from index 0, and _start ends at 3.
					Array.Copy(this._buffer, 0, buffer, offset + end, this._start);
				}

				// decrease counter
				this._used -= count;

				// The caller may get fewer bytes than requested. This is 0 when the buffer is
				// empty and never blocks waiting for data.
				return count;
			}
		}

		/// <summary>
		/// Writes a sequence of bytes to the current.
		/// </summary>
		public void Write(byte[] buffer, int offset, int count)
		{
			// Free is read inside the lock, so the space check and the write cannot interleave
			// with another write.
			lock (this._sync)
			{
				// make sure there's room in the buffer
				if (count > this.Free)
					throw new InvalidOperationException("Not enough space in the buffer.");

				// calculate offset
				int index = (this._start + this._used) % this._buffer.Length;

				// update counter
				this._used += count;

				// number of bytes from offset to end of buffer
				int end = this._buffer.Length - index;

				// Write position is (start + used) mod capacity. With capacity 8, start 6, used 1
				// and count 4, index is 7, so one byte goes at the end and three at 0.
				if (count <= end)
				{
					// copy all data to this from the start of internal _buffer
					Array.Copy(buffer, offset, this._buffer, index, count);
				}
				else
				{
					// copy data up to the end of _buffer
					Array.Copy(buffer, offset, this._buffer, index, end);

					// copy the remaining data from the start of _buffer
					Array.Copy(buffer, offset + end, this._buffer, 0, count - end);
				}
			}
		}

		/// <summary>
		/// Gets the number of bytes currently stored in the buffer.
		/// </summary>
		public int Length { get { return this._used; } }

		/// <summary>
		/// Gets the size of this buffer.
		/// </summary>
		public int Capacity { get { return this._buffer.Length; } }

		/// <summary>
		/// Gets the number of bytes that fit in the buffer.
		/// </summary>
		public int Free { get { return this._buffer.Length - this._used; } }
	}
}
