/*
 * Helpers for an FTP client. FtpMethodCache keeps reflection handles to overloads of Ftp and
 * FtpWebRequest. DeflateReadStream yields deflate-compressed bytes read from another stream,
 * behind two fixed leading bytes. FeatureFlags is a bag of boolean switches, and
 * FtpStatusException tags a status error with a data channel mode. LineCollectingStream and
 * FtpListingCollector are MemoryStreams that split written bytes into lines at each LF, filter
 * them through an optional condition and event handler, and collect either the raw lines or parsed
 * FtpFileInfo entries; the last partial line is handled only on Close or GetFileList.
 */
using System;
using System.Reflection;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Text;

using NorraTix.Net;
using Quatezo.IO;

// reflection related methods
internal static class FtpMethodCache {
	/// <summary>
	/// Each handle is looked up once, when the class is first used, by the exact parameter types
	/// given, which picks one overload; GetMethod returns null if no public method with that
	/// signature exists.
	/// </summary>
	public static readonly System.Reflection.MethodInfo SetFilePermissionsMethod = typeof(Ftp).GetMethod("SetFilePermissions", new Type[] { typeof(string), typeof(FtpFilePermissions) });
	public static readonly System.Reflection.MethodInfo SetFilePermissionsCodeMethod = typeof(Ftp).GetMethod("SetFilePermissions", new Type[] { typeof(string), typeof(int) });
	public static readonly System.Reflection.MethodInfo SetFilePermissionsTextMethod = typeof(Ftp).GetMethod("SetFilePermissions", new Type[] { typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo SetMultipleFilesPermissionsMethod = typeof(Ftp).GetMethod("SetMultipleFilesPermissions", new Type[] { typeof(string), typeof(FtpFilePermissions), typeof(bool), typeof(SearchCondition) });
	public static readonly System.Reflection.MethodInfo SetMultipleFilesPermissionsCodeMethod = typeof(Ftp).GetMethod("SetMultipleFilesPermissions", new Type[] { typeof(string), typeof(int), typeof(bool), typeof(SearchCondition) });
	public static readonly System.Reflection.MethodInfo SetMultipleFilesPermissionsTextMethod = typeof(Ftp).GetMethod("SetMultipleFilesPermissions", new Type[] { typeof(string), typeof(string), typeof(bool), typeof(SearchCondition) });
	/// <summary>
	/// An empty type array selects the parameterless overload.
	/// </summary>
	public static readonly System.Reflection.MethodInfo GetServerTimeDifferenceMethod = typeof(Ftp).GetMethod("GetServerTimeDifference", new Type[] { });
	public static readonly System.Reflection.MethodInfo ResumeUploadStreamMethod = typeof(Ftp).GetMethod("ResumeUploadFile", new Type[] { typeof(System.IO.Stream), typeof(string) });
	public static readonly System.Reflection.MethodInfo ResumeUploadFileMethod = typeof(Ftp).GetMethod("ResumeUploadFile", new Type[] { typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo ResumeDownloadFileMethod = typeof(Ftp).GetMethod("ResumeDownloadFile", new Type[] { typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo AppendFileMethod = typeof(Ftp).GetMethod("AppendFile", new Type[] { typeof(string), typeof(string), typeof(long), typeof(long) });
	public static readonly System.Reflection.MethodInfo AppendStreamMethod = typeof(Ftp).GetMethod("AppendFile", new Type[] { typeof(System.IO.Stream), typeof(string), typeof(long) });
	public static readonly System.Reflection.MethodInfo ClearCommandChannelMethod = typeof(Ftp).GetMethod("ClearCommandChannel", new Type[] { });
	public static readonly System.Reflection.MethodInfo ConnectMethod = typeof(Ftp).GetMethod("Connect", new Type[] { typeof(string), typeof(int) });
	public static readonly System.Reflection.MethodInfo ConnectSecureMethod = typeof(Ftp).GetMethod("Connect", new Type[] { typeof(string), typeof(int), typeof(SecurityMode) });
	public static readonly System.Reflection.MethodInfo DisconnectMethod = typeof(Ftp).GetMethod("Disconnect", new Type[] { });
	public static readonly System.Reflection.MethodInfo FileExistsMethod = typeof(Ftp).GetMethod("FileExists", new Type[] { typeof(string) });
	public static readonly System.Reflection.MethodInfo GetCurrentDirectoryMethod = typeof(Ftp).GetMethod("GetCurrentDirectory", new Type[] { });
	public static readonly System.Reflection.MethodInfo GetDownloadStreamMethod = typeof(Ftp).GetMethod("GetDownloadStream", new Type[] { typeof(string), typeof(SeekOrigin), typeof(long) });
	public static readonly System.Reflection.MethodInfo DownloadFileRangeMethod = typeof(Ftp).GetMethod("DownloadFile", new Type[] { typeof(string), typeof(string), typeof(long), typeof(long) });
	public static readonly System.Reflection.MethodInfo DownloadFileToStreamMethod = typeof(Ftp).GetMethod("DownloadFile", new Type[] { typeof(string), typeof(System.IO.Stream), typeof(long) });
	/// <summary>
	/// These two are looked up on FtpWebRequest rather than on Ftp.
	/// </summary>
	public static readonly System.Reflection.MethodInfo GetRequestStreamMethod = typeof(NorraTix.Net.FtpWebRequest).GetMethod("GetRequestStream", new Type[] { });
	public static readonly System.Reflection.MethodInfo GetResponseMethod = typeof(NorraTix.Net.FtpWebRequest).GetMethod("GetResponse", new Type[] { });
	public static readonly System.Reflection.MethodInfo GetUploadStreamMethod = typeof(Ftp).GetMethod("GetUploadStream", new Type[] { typeof(string), typeof(SeekOrigin), typeof(long) });
	public static readonly System.Reflection.MethodInfo KeepAliveMethod = typeof(Ftp).GetMethod("KeepAlive", new Type[] { });
	public static readonly System.Reflection.MethodInfo AuthenticateMethod = typeof(Ftp).GetMethod("Authenticate", new Type[] { typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo UploadFileRangeMethod = typeof(Ftp).GetMethod("UploadFile", new Type[] { typeof(string), typeof(string), typeof(long), typeof(long), typeof(long) });
	public static readonly System.Reflection.MethodInfo UploadFileFromStreamMethod = typeof(Ftp).GetMethod("UploadFile", new Type[] { typeof(System.IO.Stream), typeof(string), typeof(long), typeof(long) });
	public static readonly System.Reflection.MethodInfo UploadUniqueFileNameMethod = typeof(Ftp).GetMethod("UploadUniqueFile", new Type[] { typeof(string) });
	public static readonly System.Reflection.MethodInfo UploadUniqueFileFromStreamMethod = typeof(Ftp).GetMethod("UploadUniqueFile", new Type[] { typeof(System.IO.Stream) });
	public static readonly System.Reflection.MethodInfo ReadResponseMethod = typeof(Ftp).GetMethod("ReadResponse", new Type[] { });
	public static readonly System.Reflection.MethodInfo RenameMethod = typeof(Ftp).GetMethod("Rename", new Type[] { typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo SendCommandMethod = typeof(Ftp).GetMethod("SendCommand", new Type[] { typeof(string) });
	public static readonly System.Reflection.MethodInfo UploadFilesWithOptionsMethod = typeof(Ftp).GetMethod("UploadFiles", new Type[] { typeof(string), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo UploadFilesFromNamesMethod = typeof(Ftp).GetMethod("UploadFiles", new Type[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo UploadFilesFromInfosMethod = typeof(Ftp).GetMethod("UploadFiles", new Type[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo UploadFilesFromDirectoryMethod = typeof(Ftp).GetMethod("UploadFiles", new Type[] { typeof(string), typeof(string), typeof(string) });
	public static readonly System.Reflection.MethodInfo DownloadFilesWithOptionsMethod = typeof(Ftp).GetMethod("DownloadFiles", new Type[] { typeof(string), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo DownloadFilesFromNamesMethod = typeof(Ftp).GetMethod("DownloadFiles", new Type[] { typeof(string), typeof(string[]), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo DownloadFilesFromInfosMethod = typeof(Ftp).GetMethod("DownloadFiles", new Type[] { typeof(string), typeof(IFileInfo[]), typeof(string), typeof(TransferOptions) });
	public static readonly System.Reflection.MethodInfo DownloadFilesToDirectoryMethod = typeof(Ftp).GetMethod("DownloadFiles", new Type[] { typeof(string), typeof(string), typeof(string) });
}

/// <summary>
/// Immutable pair of a success flag and an integer code; both fields are readonly, so one instance
/// such as Initial can be handed out to many callers.
/// </summary>
internal class FlagAndIndex {
	private readonly bool _success;
	private readonly int _code;
	
	internal FlagAndIndex(bool success, int code) {
		_success = success;
		_code = code;
	}
	
	public bool Success { get { return _success; } }
	
	public int Code { get { return _code; } }
	
	internal static readonly FlagAndIndex Initial = new FlagAndIndex(true, 0);
}

// stream that compresses the data read from another stream
internal class DeflateReadStream : System.IO.Stream {
	/// <summary>
	/// Holds compressed bytes not yet returned by Read; Read shifts the unread remainder to the
	/// front after each call, so the buffer always starts at the next byte to hand out.
	/// </summary>
	private readonly System.IO.MemoryStream _tempStream;
	/// <summary>
	/// Created with leaveOpen true, so closing it to finish compression flushes the last block into
	/// _tempStream without closing it, and Read can still drain it.
	/// </summary>
	private readonly System.IO.Compression.DeflateStream _compStream;
	private bool _endOfStream;
	/// <summary>
	/// Limit on input bytes to read; a negative value means read until the input returns 0.
	/// </summary>
	private readonly long _count;
	private readonly System.IO.Stream _input;
	/// <summary>
	/// Uncompressed bytes taken from the input so far; it drives the limit check and is exposed as
	/// BytesRead.
	/// </summary>
	private long _position;
	private readonly byte[] _buf = new byte[4096];
	
	public DeflateReadStream(System.IO.Stream fileStream, long bytes) {
		_input = fileStream;
		_count = bytes;
		_tempStream = new System.IO.MemoryStream();
		// The two fixed bytes are written before the compressor is attached, so they come out
		// ahead of all compressed data.
		_tempStream.WriteByte(88);
		_tempStream.WriteByte(133);
		_compStream = new System.IO.Compression.DeflateStream(_tempStream, System.IO.Compression.CompressionMode.Compress, true);
	}
	
	/// <summary>
	/// The input is closed on every call, but compression is finished only once, guarded by
	/// _endOfStream, which Read may already have set.
	/// </summary>
	public override void Close() {
		_input.Close();
		
		if (_endOfStream)
			return;
		
		_endOfStream = true;
		FinishCompression();
	}
	
	private void FinishCompression() {
		_compStream.Close();
	}
	
	public override void Flush() {
	}
	
	/// <summary>
	/// Feeds input through the compressor until at least size compressed bytes are buffered or the
	/// input is done. While input remains, the loop only stops with Length &gt;= size, so a short
	/// or zero return means the end has been reached. Example with limit 10000: after 8192 bytes,
	/// the next pass reads min(1808, 4096) = 1808.
	/// </summary>
	public override int Read(byte[] buffer, int offset, int size) {
		while (!_endOfStream && _tempStream.Length < size) {
			int count = _buf.Length;
			if (_count >= 0)
				count = (int)Math.Min(_count - _position, count);
			// Once the limit is reached, count is already 0 and the input is not read again.
			if (count != 0)
				count = _input.Read(_buf, 0, count);
			// A zero from either the limit or the input finishes compression, which flushes the
			// remaining compressed bytes into _tempStream before they are copied out below.
			if (count == 0) {
				_endOfStream = true;
				FinishCompression();
				break;
			}
			
			_position += count;
			_compStream.Write(_buf, 0, count);
		}
		
		size = Math.Min(size, (int)_tempStream.Length);
		if (size > 0) {
			// GetBuffer gives the MemoryStream's own array, which is valid only up to Length.
			byte[] temp = _tempStream.GetBuffer();
			Array.Copy(temp, 0, buffer, offset, size);
			// Example: 10 bytes buffered and size 4, so 4 are copied out, the other 6 move to the
			// front, and the length becomes 6. SetLength also pulls the write position back to the
			// new end, so the compressor's next output lands right after the kept bytes.
			Array.Copy(temp, size, temp, 0, (int)_tempStream.Length - size);
			_tempStream.SetLength(_tempStream.Length - size);
		}
		
		return size;
	}
	
	public override long Seek(long offset, System.IO.SeekOrigin origin) {
		throw new System.NotSupportedException();
	}
	
	public override void SetLength(long value) {
		throw new System.NotSupportedException();
	}
	
	public override void Write(byte[] buffer, int offset, int size) {
		throw new System.NotSupportedException();
	}
	
	public override bool CanRead { get { return true; } }
	
	public override bool CanSeek { get { return false; } }
	
	public override bool CanWrite { get { return false; } }
	
	public override long Length { get { throw new System.NotSupportedException(); } }
	
	public override long Position {
		get { throw new System.NotSupportedException(); }
		set { throw new System.NotSupportedException(); }
	}
	
	public long BytesRead { get { return _position; } }
}

// set of switches
internal class FeatureFlags {
	/// <summary>
	/// Only _flag14 starts as true; every other switch starts as false.
	/// </summary>
	private bool _keepAlive;
	private bool _trustCccReply;
	private bool _skipAbortSignal;
	private bool _useControlAddressForPassive;
	private bool _ignorePassiveAddressFix;
	private bool _noTelnetInterrupt;
	private bool _noAbortCommand;
	private bool _isAsync;
	private bool _flag9;
	private bool _flag10;
	private bool _flag11;
	private bool _flag12;
	private bool _flag13;
	private bool _flag14 = true;
	private bool _flag15;
	
	/// <summary>
	/// Flag1 to Flag8 read and write the same fields as the named methods below, so setting one
	/// through either path changes both. Flag9 to Flag15 have no other accessor here.
	/// </summary>
	public bool Flag1 { get { return _keepAlive; } set { _keepAlive = value; } }
	
	public bool Flag2 { get { return _trustCccReply; } set { _trustCccReply = value; } }
	
	public bool Flag3 { get { return _skipAbortSignal; } set { _skipAbortSignal = value; } }
	
	public bool Flag4 { get { return _useControlAddressForPassive; } set { _useControlAddressForPassive = value; } }
	
	public bool Flag5 { get { return _ignorePassiveAddressFix; } set { _ignorePassiveAddressFix = value; } }
	
	public bool Flag6 { get { return _noTelnetInterrupt; } set { _noTelnetInterrupt = value; } }
	
	public bool Flag7 { get { return _noAbortCommand; } set { _noAbortCommand = value; } }
	
	public bool Flag8 { get { return _isAsync; } set { _isAsync = value; } }
	
	public bool Flag9 { get { return _flag9; } set { _flag9 = value; } }
	
	public bool Flag10 { get { return _flag10; } set { _flag10 = value; } }
	
	public bool Flag11 { get { return _flag11; } set { _flag11 = value; } }
	
	public bool Flag12 { get { return _flag12; } set { _flag12 = value; } }
	
	public bool Flag13 { get { return _flag13; } set { _flag13 = value; } }
	
	public bool Flag14 { get { return _flag14; } set { _flag14 = value; } }
	
	public bool Flag15 { get { return _flag15; } set { _flag15 = value; } }

	// The switches under the names that Ftp and its data streams read them by. NOOPs are sent
	// during a transfer only while the keep-alive switch is on, so it also says whether their
	// replies are still to be read once the data has gone through.
	public bool KeepAliveDuringTransfer() { return _keepAlive; }

	/// <summary>
	/// Same field as Flag1 and KeepAliveDuringTransfer.
	/// </summary>
	public bool GetKeepAlive() { return _keepAlive; }

	public void SetKeepAlive(bool value) { _keepAlive = value; }

	public bool AllDataTransferred() { return _keepAlive; }

	public bool TrustCccReply() { return _trustCccReply; }

	public bool SkipAbortSignal() { return _skipAbortSignal; }

	public bool UseControlAddressForPassive() { return _useControlAddressForPassive; }

	public bool IgnorePassiveAddressFix() { return _ignorePassiveAddressFix; }

	public bool GetNoTelnetInterrupt() { return _noTelnetInterrupt; }

	public void SetNoTelnetInterrupt(bool value) { _noTelnetInterrupt = value; }

	public bool GetNoAbortCommand() { return _noAbortCommand; }

	public void SetNoAbortCommand(bool value) { _noAbortCommand = value; }

	public bool IsAsync() { return _isAsync; }
}

// status error tagged with its data channel mode
[Serializable]
internal class FtpStatusException : ReceiveResult {
	/// <summary>
	/// Data channel mode that was in use when the status error arose.
	/// </summary>
	private readonly DataChannelMode _source;
	/// <summary>
	/// Copies the message, status and inner exception of the given result; the overload below also
	/// passes the whole response array, offset 0 and full length, and reads response.Length, so
	/// response must be non-null.
	/// </summary>
	public FtpStatusException(DataChannelMode source, ReceiveResult result): base(result.Message, result.Status, result.InnerException) {
		_source = source;
	}
	internal FtpStatusException(DataChannelMode source, ReceiveResult result, byte[] response): base(result.Message, result.Status, result.InnerException, response, 0, response.Length) {
		_source = source;
	}
	public DataChannelMode Source { get { return _source; } }
}

// internal stream used by files/directing listings methods
internal class LineCollectingStream : System.IO.MemoryStream {
	/// <summary>
	/// Set from the handler's Cancel flag; once true, Write, Close and ProcessBuffer stop handling
	/// data.
	/// </summary>
	private bool _cancelled;
	/// <summary>
	/// Taken from ftp and left null when no Ftp is given; ProcessBuffer decodes every line with it.
	/// </summary>
	private readonly System.Text.Encoding _encoding;
	internal readonly NorraTix.Net.Ftp ftp;
	private readonly FtpListingEventHandler _eventHandler;
	/// <summary>
	/// Raw lines accepted by the base ProcessLine go here; FtpListingCollector passes null and
	/// overrides ProcessLine instead.
	/// </summary>
	private readonly System.Collections.ArrayList _listing;
	private readonly NorraTix.Net.FtpListingCommand _command;
	private readonly SearchCondition _condition;
	private readonly bool _alwaysIncludeDirectories;
	protected readonly string basePath;
	
	public LineCollectingStream(Ftp ftp, SearchCondition condition, bool alwaysIncludeDirectories, string path, FtpListingEventHandler eventHandler, FtpListingCommand command, System.Collections.ArrayList listing) {
		this.ftp = ftp;
		_condition = condition;
		_alwaysIncludeDirectories = alwaysIncludeDirectories;
		basePath = path;
		if (this.ftp != null)
			_encoding = this.ftp.Encoding;
		// Adding to the still-null delegate field leaves it holding just the given handler, or
		// null if none is given.
		_eventHandler += eventHandler;
		_command= command;
		_listing = listing;
	}
	
	/// <summary>
	/// Write keeps bytes after the last LF buffered, so the final line without a newline is
	/// processed here. An empty stream yields an empty line, which ProcessLine ignores.
	/// </summary>
	public override void Close() {
		if (!_cancelled) {
			ProcessBuffer(GetBuffer(), 0, (int) Length);
			base.Close();
		}
	}
	
	/// <summary>
	/// Scans count bytes from offset and returns the absolute index of the first LF, or -1. CR is
	/// not searched for here; ProcessBuffer trims it.
	/// </summary>
	private static int FindNewLine(byte[] buffer, int offset, int count) {
		for (int i = 0; i < count; i++) {
			int index = offset + i;
			if (buffer[index] == '\n') // (char) 0x0A, 
				return index;
		}
		return -1;
	}
	
	/// <summary>
	/// Returns false when the entry is to be dropped. A directory that fails the condition is still
	/// kept when _alwaysIncludeDirectories is set. Once cancelled, every further entry is dropped.
	/// </summary>
	protected bool ApplyListingFilter(ref string line, ref NorraTix.Net.FtpFileInfo fileInfo) {
		// A null fileInfo, as from the base ProcessLine, skips the condition test.
		if (fileInfo != null && _condition != null && !fileInfo.Matches(_condition)) {
			if (!fileInfo.IsDirectory || !_alwaysIncludeDirectories)
				return false;
		}
		if (_cancelled)
			return false;
		if (_eventHandler != null) {
			FtpListingEventArgs args = new FtpListingEventArgs(_command, line, fileInfo);
			// The handler gets the Ftp instance as sender, which is null for the collector built
			// without one.
			_eventHandler(ftp, args);
			_cancelled = args.Cancel;
			// Skip keeps the entry from being stored: callers see true with line, and here also
			// fileInfo, set to null.
			if (args.Skip) {
				line = null;
				fileInfo = null;
			}
		}
		return true;
	}
	
	/// <summary>
	/// The base version never parses lines, so fileInfo stays null, the condition never applies,
	/// and the raw line is stored unless it was dropped or skipped.
	/// </summary>
	public virtual void ProcessLine(string line) {
		if (line.Length != 0) {
			NorraTix.Net.FtpFileInfo fileInfo = null;
			if (ApplyListingFilter(ref line, ref fileInfo) && line != null)
				_listing.Add(line);
		}
	}
	
	/// <summary>
	/// Trims trailing CR and LF bytes before decoding. Example: "a.txt\r" has count 6, which
	/// becomes 5 and decodes to "a.txt". A bare CR trims to an empty line, which ProcessLine
	/// ignores.
	/// </summary>
	private void ProcessBuffer(byte[] buffer, int offset, int count) {
		if (!_cancelled) {
			bool done = false;
			while (count > 0 && !done) {
				byte b = buffer[offset + count - 1];
				if (b == '\n' || b == '\r')
					count--;
				else
					done = true;
			}
			string line = _encoding.GetString(buffer, offset, count);
			ProcessLine(line);
		}
	}
	
	/// <summary>
	/// First completes a line held from earlier writes, then handles every further complete line
	/// straight from the caller's buffer and keeps only the tail. Example: "ab" held, then
	/// "c\nde\nf" is written, so "abc" is processed, then "de", and "f" is kept.
	/// </summary>
	public override void Write(byte[] buffer, int offset, int count) {
		if (!_cancelled) {
			// With nothing held, the loop below can work on the caller's buffer directly.
			if (Length > 0) {
				int index = FindNewLine(buffer, offset, count);
				if (index < 0) { // not found
					base.Write(buffer, offset, count);
					return;
				}
				int len = index - offset;
				base.Write(buffer, offset, len);
				// The extra 1 steps past the LF itself.
				count -= len + 1;
				offset = index + 1;
				ProcessBuffer(GetBuffer(), 0, (int) Length);
				// Empties the held bytes; the write position moves back to 0, so the next
				// base.Write starts a new line.
				SetLength(0);
			}
			while (true) {
				int index = FindNewLine(buffer, offset, count);
				if (index < 0) { // not found
					base.Write(buffer, offset, count);
					return;
				}
				int len = index - offset;
				ProcessBuffer(buffer, offset, len);
				count -= len + 1;
				offset = index + 1;
			}
		}
	}
	
	public bool IsCancelled {
		get { return _cancelled; }
	}
}

// internal stream used by fileList method of Ftp class
internal class FtpListingCollector : LineCollectingStream {
	/// <summary>
	/// A VMS LIST line containing ';' is parked here until the next line shows whether it continues
	/// the entry.
	/// </summary>
	private NorraTix.Net.FtpFileInfo _heldFileInfo;
	private string _heldLine;
	private readonly NorraTix.Net.FtpFileInfoCollection _fileList;
	private readonly NorraTix.Net.FtpListingCommand _command;
	/// <summary>
	/// Counts every parsed entry offered to AddEntry, before filtering; GetFileList publishes it as
	/// unfilteredCount.
	/// </summary>
	private int _count;
	
	/// <summary>
	/// Builds a collector with no Ftp, condition, path or handler, so entries are only parsed and
	/// stored. The base gets List, but parsing uses this class's own _command.
	/// </summary>
	public FtpListingCollector(NorraTix.Net.FtpFileInfoCollection fileList, NorraTix.Net.FtpListingCommand command): base(null, null, false, null, null, NorraTix.Net.FtpListingCommand.List, null) {
		_fileList = fileList;
		_command = command;
	}
	
	public FtpListingCollector(NorraTix.Net.Ftp ftp, Quatezo.IO.SearchCondition condition, bool alwaysIncludeDirectories, string path, NorraTix.Net.FtpListingEventHandler eventHandler, NorraTix.Net.FtpListingCommand command): base(ftp, condition, alwaysIncludeDirectories, path, eventHandler, command, null) {
		_fileList = new NorraTix.Net.FtpFileInfoCollection();
		_command= command;
	}
	
	/// <summary>
	/// Accepted entries get FullName built from basePath when one is set, and go in through
	/// AddIfAbsent rather than a plain add. A skipped entry has fileInfo nulled by the filter, so
	/// it is not stored.
	/// </summary>
	private void AddEntry(string line, NorraTix.Net.FtpFileInfo fileInfo) {
		_count++;
		if (ApplyListingFilter(ref line, ref fileInfo)) {
			if (fileInfo != null) {
				fileInfo.FullName = basePath != null ? Quatezo.IO.FileSystemPath.Combine(basePath, fileInfo.Name) : fileInfo.Name;
				_fileList.AddIfAbsent(fileInfo);
			}
			_heldLine = null;
			_heldFileInfo = null;
		}
	}
	
	/// <summary>
	/// Example: "FOO.TXT;1" alone is held. If the next line starts with a space and the joined text
	/// parses as VMS, the joined entry is added. Otherwise the held entry is added on its own and
	/// the new line is parsed normally.
	/// </summary>
	public override void ProcessLine(string line) {
		if (line.Length != 0) {
			NorraTix.Net.FtpFileInfo fileInfo;
			if (_heldLine != null) {
				if (line.Length > 0 && line[0] == ' ') {
					// workaround servers not showing 2 lines of data for a vms file name
					string joined = _heldLine + line;
					// The joined text is parsed with the two-argument FromListing, without the
					// listing command.
					fileInfo = NorraTix.Net.FtpFileInfo.FromListing(ftp, joined);
					if (fileInfo != null && fileInfo.System == NorraTix.Net.FtpFileOs.Vms) {
						AddEntry(joined, fileInfo);
						_heldFileInfo = null;
						_heldLine = null;
						return;
					}
				}
				AddEntry(_heldLine, _heldFileInfo);
				_heldFileInfo = null;
				_heldLine = null;
			}
			// Lines that do not parse give null and are dropped without being counted.
			fileInfo = NorraTix.Net.FtpFileInfo.FromListing(ftp, line, _command);
			if (fileInfo != null) {
				// Only LIST output is held, and only when a ';' appears after the first character.
				if (_command == NorraTix.Net.FtpListingCommand.List && fileInfo.System == NorraTix.Net.FtpFileOs.Vms && line.IndexOf(';') > 0) {
					// workaround servers not showing 2 lines of data for a vms file name
					_heldLine = line;
					_heldFileInfo = fileInfo;
					return;
				}
				AddEntry(line, fileInfo);
				_heldLine = null;
				_heldFileInfo = null;
			}
		}
	}
	
	/// <summary>
	/// An entry still held back waiting for a continuation line is added now, as no line follows.
	/// </summary>
	public NorraTix.Net.FtpFileInfoCollection GetFileList() {
		if (_heldLine != null)
			AddEntry(_heldLine, _heldFileInfo);
		// Set on each call from the running count, so it includes the held entry just added.
		_fileList.unfilteredCount = _count;
		return _fileList;
	}
}
