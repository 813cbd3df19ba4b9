/*
 * Builds and parses SFTP messages sent over an SSH channel. Request classes keep their arguments
 * from the constructor. Their Write method emits a type byte, then usually a request id, then
 * their fields, through the Write helpers inherited from Packet. Reply classes take a received
 * buffer slice and check its first byte against the expected SshPacketType, throwing
 * InvalidOperationException on a mismatch. They then read fields in wire order through an
 * SshPacketParser. A reply's RequestId or ResponseId carries the id of the request it answers, and
 * handles from PckFxpHandle are passed as-is into the close, fstat, read, readdir and write
 * requests.
 */
using System;
using System.Collections;
using System.Text;
using System.Globalization;
using Quatezo.Net;
using Quatezo.IO;

#region INIT
/// <summary>
/// Opening request of a session; unlike the other requests it carries no request id, only the type
/// byte and a version.
/// </summary>
internal class PckFxpInit : Packet
{
    /// <summary>
    /// The int is cast to uint, so in the default unchecked context a negative argument such as -1
    /// becomes 4294967295, which Write then caps at 3.
    /// </summary>
    public PckFxpInit(int version) { this.version = (uint)version; }
    /// <summary>
    /// Only ToString shows the uncapped value: PckFxpInit(6) prints Version:6 while Write sends 3.
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_INIT, Version:{0}", this.version); }
    /// <summary>
    /// The version sent is capped at 3, whatever the constructor was given. For example,
    /// PckFxpInit(6) writes 3, and PckFxpInit(2) writes 2. The leading byte 1 is the packet type.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_INIT); Write(writer, Math.Min(this.version, 3u)); }
    #region Fields
    private uint version;
    #endregion
}
#endregion

#region VERSION
/// <summary>
/// Reply to PckFxpInit, holding the server's version and any extension name and data pairs that
/// follow it.
/// </summary>
internal class VersionResponse : Packet
{
    /// <summary>
    /// Maps each extension name to its data string; filled only by the constructor and left empty
    /// when the reply ends right after the version.
    /// </summary>
    private Hashtable extensions = new Hashtable();
    public VersionResponse(Byte[] buffer, int offset, int length, Encoding encoding)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_VERSION)
            throw new InvalidOperationException("Invalid message.");
        this.version = (int)reader.ReadUInt32();
        // Extension pairs are read as name then data for as long as reader.Remaining stays above zero.
        // Hashtable.Add throws if the server sends the same extension name twice.
        while (reader.Remaining > 0)
        {
            string name = reader.ReadString();
            string data = reader.ReadString();
            extensions.Add(name, data);
        }
    }
    /// <summary>
    /// The Hashtable indexer yields null for a name that was not sent, so an unknown extension
    /// gives null rather than an exception.
    /// </summary>
    public string GetExtension(string name) { return extensions[name] as string; }
    /// <summary>
    /// Builds a new array on each call; the order follows the Hashtable's internal layout, not the
    /// order the server sent the names in.
    /// </summary>
    public string[] GetExtensionNames() { string[] names = new string[extensions.Keys.Count]; extensions.Keys.CopyTo(names, 0); return names; }
    /// <summary>
    /// Adds an s for every count except 1, so an empty table prints "0 extensions".
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_VERSION, Version:{0}, {1} extension{2}", this.version, extensions.Count, extensions.Count != 1 ? "s" : ""); }
    #region Properties
    /// <summary>
    /// Gets the protocol version. the server is expected to advertise the value of the 
    /// lowest common denominator (such that either client or server may exit with an error if the
    /// version is unacceptable).
    /// </summary>
    public int Version { get { return this.version; } }
    #endregion
    #region Fields
    private int version;
    #endregion
}
#endregion

#region CLOSE
/// <summary>
/// Request built from a request id and a handle; the handle array is stored by reference and only
/// read when Write or ToString runs, so changes made to it before then are what get sent.
/// </summary>
internal class PckFxpClose : Packet
{
    public PckFxpClose(uint requestId, Byte[] handle) { this.requestId = requestId; this.handle = handle; }
    /// <summary>
    /// The 0x prefix comes from the format text; the handle itself is rendered by ToPacketString.
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_CLOSE, Handle: 0x{0}, Id:{1}", ToPacketString(this.handle), this.requestId); }
    /// <summary>
    /// The handle is sent exactly as returned in a PckFxpHandle. Each request that takes a handle
    /// writes it right after the request id.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_CLOSE); Write(writer, this.requestId); Write(writer, this.handle, false); }
    #region Fields
    private Byte[] handle;
    private uint requestId;
    #endregion
}
#endregion

#region ATTRS
/// <summary>
/// Reply carrying a request id followed by one attributes block.
/// </summary>
internal class PckFxpAttrs : Packet
{
    public PckFxpAttrs(Byte[] buffer, int offset, int length, Encoding encoding, int version)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_ATTRS)
            throw new InvalidOperationException("Invalid message.");
        this.requestId = reader.ReadUInt32();
        // The reader, now positioned just after the request id, is handed to SftpFileAttributes
        // along with version, because that version decides how the attribute fields are read.
        this.attributes = new SftpFileAttributes(reader, version);
    }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_ATTRS, Id:{0}", this.requestId); }
    #region Properties
    /// <summary>
    /// Gets the server attributes.
    /// </summary>
    public SftpFileAttributes FileAttributes { get { return this.attributes; } }
    /// <summary>
    /// Gets the attributes id. Id refers to the request id.
    /// </summary>
    public uint RequestId { get { return this.requestId; } }
    #endregion
    #region Fields
    private SftpFileAttributes attributes;
    private uint requestId;
    #endregion
}
#endregion

#region DATA
/// <summary>
/// Data reply that keeps a reference to the received buffer and records where the payload starts
/// and how long it is, instead of holding a separate payload array.
/// </summary>
internal class PckFxpDataOffset : Packet
{
    public PckFxpDataOffset(Byte[] buffer, int offset, int length, Encoding encoding)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_DATA)
            throw new InvalidOperationException("Invalid message.");
        this.requestId = reader.ReadUInt32();
        // The received buffer itself is kept, so any later change to it shows through Buffer.
        this.data = buffer;
        // The 32-bit length is cast to int; a value above int.MaxValue turns negative and is then
        // rejected by the check below.
        this.length = (int)reader.ReadUInt32();
        // Taken after the length field has been read, so Offset marks the first payload byte as
        // the parser reports its position.
        this.offset = reader.Position;
        // A declared length larger than what is left is refused; for example, a reply declaring
        // 100 bytes with only 60 remaining throws instead of exposing bytes past the message.
        if (this.length < 0 || this.length > reader.Remaining)
            throw new InvalidOperationException("Invalid message.");
    }
    /// <summary>
    /// The byte count printed is the declared payload length, not the size of the underlying
    /// buffer.
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_DATA, {0} byte{1}, Id:{2}", this.length, (this.length != 1 ? "s" : ""), this.requestId); }
    #region Properties
    /// <summary>
    /// Gets the message's data.
    /// </summary>
    public Byte[] Buffer { get { return this.data; } }
    /// <summary>
    /// Gets the position within the message's data.
    /// </summary>
    public int Offset { get { return this.offset; } }
    /// <summary>
    /// Gets the message's data length.
    /// </summary>
    public int Count { get { return this.length; } }
    /// <summary>
    /// Gets the message id.
    /// </summary>
    public uint RequestId { get { return this.requestId; } }
    #endregion
    #region Fields
    private Byte[] data;
    private uint requestId;
    private int offset;
    private int length;
    #endregion
}
/// <summary>
/// Parses the same SSH_FXP_DATA layout as PckFxpDataOffset, for callers that want the payload as a
/// standalone array.
/// </summary>
internal class PckFxpData : Packet
{
    public PckFxpData(Byte[] buffer, int offset, int length, Encoding encoding)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_DATA)
            throw new InvalidOperationException("Invalid message.");
        this.requestId = reader.ReadUInt32();
        // Unlike PckFxpDataOffset, the payload is exposed as its own array read from the reader, with
        // no offset or length.
        this.data = reader.ReadBinary();
    }
    /// <summary>
    /// The count printed is Data.Length, so an empty payload prints "0 bytes".
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_DATA, {0} byte{1}, Id:{2}", this.data.Length, (this.data.Length != 1 ? "s" : ""), this.requestId); }
    #region Properties
    /// <summary>
    /// Gets the message's data.
    /// </summary>
    public Byte[] Data { get { return this.data; } }
    /// <summary>
    /// Gets the message id.
    /// </summary>
    public uint RequestId { get { return this.requestId; } }
    #endregion
    #region Fields
    private Byte[] data;
    private uint requestId;
    #endregion
}
#endregion

#region FSTAT
/// <summary>
/// Asks for the attributes of an open handle; its wire layout matches PckFxpClose and PckFxpReadDir
/// apart from the type byte.
/// </summary>
internal class FStatRequest : Packet
{
    public FStatRequest(uint requestId, Byte[] handle, int version) { this.requestId = requestId; this.handle = handle; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_FSTAT, Handle:0x{0}, Id:{1}", ToPacketString(this.handle), this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_FSTAT); Write(writer, this.requestId); Write(writer, this.handle, false); }
    #region Fields
    private Byte[] handle;
    private uint requestId;
    #endregion
}
#endregion

#region HANDLE
/// <summary>
/// Reply that gives the handle which later handle-based requests send back.
/// </summary>
internal class PckFxpHandle : Packet
{
    public PckFxpHandle(Byte[] buffer, int offset, int length, Encoding encoding)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_HANDLE)
            throw new InvalidOperationException("Invalid message.");
        this.requestId = reader.ReadUInt32();
        // The handle is read as a length-prefixed binary field; its bytes are treated as opaque
        // and passed on unchanged to the close, fstat, read, readdir and write requests.
        this.handle = reader.ReadBinary();
    }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_HANDLE, Handle:0x{0}, Id:{1}", ToPacketString(this.handle), this.requestId); }
    #region Properties
    /// <summary>
    /// Gets the message's handle.
    /// </summary>
    public Byte[] Handle { get { return this.handle; } }
    /// <summary>
    /// Gets the message id.
    /// </summary>
    public uint RequestId { get { return this.requestId; } }
    #endregion
    #region Fields
    private Byte[] handle;
    private uint requestId;
    #endregion
}
#endregion

#region NAME
/// <summary>
/// Parses a name reply into one SftpFileInfo per entry. Each entry is built with the given file
/// system, path, version and WS_FTP workaround flag.
/// </summary>
internal class PckFxpName : Packet
{
    public PckFxpName(Quatezo.IO.FileSystem fileSystem, String path, Byte[] buffer, int offset, int length, Encoding encoding, int version, Boolean workaroundWsFtp)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_NAME)
            throw new InvalidOperationException("Invalid message.");
        this.requestId = reader.ReadUInt32();
        uint count = reader.ReadUInt32();
        ArrayList list = new ArrayList();
        // index is an int and count a uint, so both are widened to long for the comparison; a
        // count of zero yields an empty Items array.
        for (int index = 0; index < count; index++)
        {
            SftpFileInfo info = new SftpFileInfo(fileSystem, path, reader, version, workaroundWsFtp);
            list.Add(info);
        }
        // The ArrayList is turned into a typed array once, so Items needs no cast by callers.
        this.entries = (SftpFileInfo[])list.ToArray(typeof(SftpFileInfo));
    }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_NAME, {0} item{1}, Id:{2}", this.entries.Length, (this.entries.Length != 1 ? "s" : ""), this.requestId); }
    #region Properties
    /// <summary>
    /// Gets the message's name.
    /// </summary>
    public SftpFileInfo[] Items { get { return this.entries; } }
    /// <summary>
    /// Gets the message id.
    /// </summary>
    public uint RequestId { get { return this.requestId; } }
    #endregion
    #region Fields
    private SftpFileInfo[] entries;
    private uint requestId;
    #endregion
}
#endregion

#region MKDIR
/// <summary>
/// Request to create a directory; the path is followed by an attributes block written for the
/// stored version.
/// </summary>
internal class PckFxpMkDir : Packet
{
    public PckFxpMkDir(UInt32 requestId, String path, Int32 version)
    {
        this.version = version;
        this.requestId = requestId;
        this.path = path;
        // The attributes are always a fresh default instance, since the constructor accepts none
        // from the caller.
        this.attributes = new SftpFileAttributes();
    }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_MKDIR, Path:'{0}', Id:{1}", this.path, this.requestId); }
    /// <summary>
    /// The attributes are written for the stored version.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_MKDIR); Write(writer, this.requestId); Write(writer, this.path); this.attributes.Write(writer, this.version); }
    #region Fields
    private SftpFileAttributes attributes;
    private string path;
    private uint requestId;
    private int version;
    #endregion
}
#endregion

#region OPEN
/// <summary>
/// Request to open a file by path with open-mode flags and an attributes block.
/// </summary>
internal class PckFxpOpen : Packet
{
    #region Constructor
    /// <summary>
    /// Intializes the new instance of the <b>SSH_FXP_OPEN</b> message.
    /// </summary>
    public PckFxpOpen(UInt32 requestId, String path, RemoteFileOpenMode flags, Int32 version)
    {
        this.version = version;
        this.requestId = requestId;
        this.path = path;
        // The RemoteFileOpenMode value is cast straight to its number, so the enum's values are
        // exactly the flag bits sent on the wire.
        this.flags = (UInt32)flags;
        // As with PckFxpMkDir, a new default SftpFileAttributes is always sent after the flags.
        this.attributes = new SftpFileAttributes();
    }
    #endregion

    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_OPEN, Path:'{0}', Flags:{1}, Id:{2})", this.path, this.flags, this.requestId); }
    /// <summary>
    /// Wire order is type byte, request id, path, flags, attributes; changing that order changes
    /// the message layout.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_OPEN); Write(writer, this.requestId); Write(writer, this.path); Write(writer, this.flags); this.attributes.Write(writer, this.version); }

    #region Fields
    private SftpFileAttributes attributes;
    private string path;
    private uint flags;
    private int version;
    private uint requestId;
    #endregion
}
#endregion

#region OPENDIR
/// <summary>
/// Request to open a directory for listing; unlike PckFxpOpen it sends neither flags nor
/// attributes.
/// </summary>
internal class PckFxpOpenDir : Packet
{
    #region Constructor
    public PckFxpOpenDir(UInt32 requestId, String path)
    {
        this.requestId = requestId;
        this.path = path;
    }
    #endregion

    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_OPENDIR, Path:'{0}', Id: {1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_OPENDIR); Write(writer, this.requestId); Write(writer, this.path); }

    #region Fields
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region READ
/// <summary>
/// Asks for up to length bytes, starting at offset, from an open handle.
/// </summary>
internal class PckFxpRead : Packet
{
    /// <summary>
    /// length is cast from int to uint; in the default unchecked context -1 becomes 4294967295, so
    /// only non-negative counts give the intended request.
    /// </summary>
    public PckFxpRead(UInt32 requestId, Byte[] handle, Int64 offset, Int32 length) { this.requestId = requestId; this.handle = handle; this.offset = offset; this.length = (UInt32)length; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_READ, Handle:0x{0}, Offset:{1}, Len:{2}, Id:{3}", ToPacketString(this.handle), this.offset, this.length, this.requestId); }
    /// <summary>
    /// The long offset goes through its own Write overload after the handle, and the uint length
    /// comes last.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_READ); Write(writer, this.requestId); Write(writer, this.handle, false); Write(writer, this.offset); Write(writer, this.length); }
    #region Fields
    private Byte[] handle;
    private uint length;
    private long offset;
    private uint requestId;
    #endregion
}
#endregion

#region READDIR
/// <summary>
/// Asks for entries of a directory through a handle obtained from a directory open.
/// </summary>
internal class PckFxpReadDir : Packet
{
    public PckFxpReadDir(UInt32 requestId, Byte[] handle) { this.requestId = requestId; this.handle = handle; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_READDIR, Handle:0x{0}, Id:{1}", ToPacketString(this.handle), this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_READDIR); Write(writer, this.requestId); Write(writer, this.handle, false); }
    #region Fields
    private Byte[] handle;
    private uint requestId;
    #endregion
}
#endregion

#region READLINK
/// <summary>
/// Requests the target of a link named by path; the layout is type byte, request id, path.
/// </summary>
internal class PckFxpReadLink : Packet
{
    public PckFxpReadLink(UInt32 requestId, String path) { this.requestId = requestId; this.path = path; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_READLINK, Path:'{0}', Id:{1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_READLINK); Write(writer, this.requestId); Write(writer, this.path); }
    #region Fields
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region REALPATH
/// <summary>
/// Asks the server to resolve a path; the layout is identical to PckFxpReadLink apart from the type
/// byte.
/// </summary>
internal class PckFxpRealPath : Packet
{
    public PckFxpRealPath(UInt32 requestId, String path) { this.requestId = requestId; this.path = path; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_REALPATH, Path:'{0}', Id:{1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_REALPATH); Write(writer, this.requestId); Write(writer, this.path); }
    #region Fields
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region REMOVE
/// <summary>
/// Deletes a file by path; it uses the same type byte, id and path layout as PckFxpRmDir.
/// </summary>
internal class RemoveRequest : Packet
{
    public RemoveRequest(UInt32 requestId, String path) { this.requestId = requestId; this.path = path; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_REMOVE, Path:'{0}', Id:{1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_REMOVE); Write(writer, this.requestId); Write(writer, this.path); }
    #region Fields
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region RENAME
/// <summary>
/// oldPath is written before newPath; swapping them in Write would rename in the opposite
/// direction.
/// </summary>
internal class PckFxpRename : Packet
{
    public PckFxpRename(UInt32 requestId, String oldPath, String newPath) { this.requestId = requestId; this.oldPath = oldPath; this.newPath = newPath; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_RENAME, Old:'{0}', New:'{1}', Id{2}", this.oldPath, this.newPath, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_RENAME); Write(writer, this.requestId); Write(writer, this.oldPath); Write(writer, this.newPath); }
    #region Fields
    private string newPath;
    private uint requestId;
    private string oldPath;
    #endregion
}
#endregion

#region RMDIR
internal class PckFxpRmDir : Packet
{
    public PckFxpRmDir(UInt32 requestId, String path) { this.requestId = requestId; this.path = path; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_RMDIR, Path:'{0}', Id:{1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_RMDIR); Write(writer, this.requestId); Write(writer, this.path); }
    #region Fields
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region SETSTAT
/// <summary>
/// Unlike PckFxpMkDir and PckFxpOpen, this takes the attributes from the caller and writes them for
/// the given version.
/// </summary>
internal class SetStatRequest : Packet
{
    /// <summary>
    /// The attributes object is stored by reference and serialized only in Write, so changes made
    /// to it before Write runs are sent.
    /// </summary>
    public SetStatRequest(UInt32 requestId, String path, SftpFileAttributes attributes, Int32 version) { this.version = version; this.requestId = requestId; this.path = path; this.attributes = attributes; }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_SETSTAT, Path:'{0}', Id:{1}", this.path, this.requestId); }
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_SETSTAT); Write(writer, this.requestId); Write(writer, this.path); this.attributes.Write(writer, this.version); }
    #region Fields
    private SftpFileAttributes attributes;
    private string path;
    private uint requestId;
    private int version;
    #endregion
}
#endregion

#region STAT
/// <summary>
/// One class serves both the stat and lstat requests, and isStat chooses between them.
/// </summary>
internal class PckFxpStat : Packet
{
    public PckFxpStat(UInt32 requestId, String path, Boolean isStat, Int32 version) { this.requestId = requestId; this.path = path; this.isStat = isStat; }
    public override string ToString() { return (this.isStat) ? string.Format(CultureInfo.InvariantCulture, "SSH_FXP_STAT, Path:'{0}', Id:{1}", this.path, this.requestId) : string.Format(CultureInfo.InvariantCulture, "SSH_FXP_LSTAT, Path:'{0}', Id:{1}", this.path, this.requestId); }
    /// <summary>
    /// isStat selects the packet type. True sends 17 (SSH_FXP_STAT) and false sends 7
    /// (SSH_FXP_LSTAT), matching the two texts produced by ToString().
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, this.isStat ? (byte)SshPacketType.SSH_FXP_STAT : (byte)SshPacketType.SSH_FXP_LSTAT); Write(writer, this.requestId); Write(writer, this.path); }
    #region Fields
    private bool isStat;
    private string path;
    private uint requestId;
    #endregion
}
#endregion

#region STATUS
/// <summary>
/// Reply reporting the outcome of a request, matched to that request through ResponseId.
/// </summary>
internal class StatusResponse : Packet
{
    public StatusResponse(Byte[] buffer, int offset, int length, Encoding encoding)
    {
        SshPacketParser reader = new SshPacketParser(buffer, offset, length, encoding);
        if (reader.ReadByte() != (byte)SshPacketType.SSH_FXP_STATUS)
            throw new InvalidOperationException("Invalid message.");
        this.responseId = reader.ReadUInt32();
        this.statusCode = reader.ReadUInt32();
        // The message text is optional: when no bytes follow the code, ErrorMessage is
        // string.Empty rather than null, and any bytes after the message are left unread.
        this.errorMessage = (reader.Remaining > 0 ? reader.ReadString() : string.Empty);
    }
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_STATUS, Code:{0}, Msg:'{1}', Id:{2}", this.statusCode, this.errorMessage, this.responseId); }
    #region Properties
    /// <summary>
    /// Get the message's id.
    /// </summary>
    public uint ResponseId { get { return this.responseId; } }
    /// <summary>
    /// Gets the message's message.
    /// </summary>
    public string ErrorMessage { get { return this.errorMessage; } }
    /// <summary>
    /// Gets the message's code.
    /// </summary>
    public uint StatusCode { get { return this.statusCode; } }
    #endregion
    #region Fields
    private uint statusCode;
    private string errorMessage;
    private uint responseId;
    #endregion
}
#endregion

#region WRITE
/// <summary>
/// Writes a slice of the caller's buffer to an open handle at a file offset.
/// </summary>
internal class PckFxpWrite : Packet
{
    /// <summary>
    /// data is kept by reference together with dataOffset and dataLength, so the bytes in that
    /// range are read only when Write runs.
    /// </summary>
    public PckFxpWrite(UInt32 requestId, Byte[] handle, Int64 offset, Byte[] data, Int32 dataOffset, Int32 dataLength) { this.requestId = requestId; this.handle = handle; this.offset = offset; this.data = data; this.dataOffset = dataOffset; this.dataLength = dataLength; }
    /// <summary>
    /// The count printed is dataLength, the size of the slice, not data.Length.
    /// </summary>
    public override string ToString() { return string.Format(CultureInfo.InvariantCulture, "SSH_FXP_WRITE, Handle:0x{0}, Offset:{1}, Count:{2} byte{3}, Id:{4}", ToPacketString(this.handle), this.offset, this.dataLength, (this.dataLength != 1 ? "s" : ""), this.requestId); }
    /// <summary>
    /// The slice is passed to the Write overload that takes an offset and a count, so the caller's
    /// array does not need trimming first.
    /// </summary>
    public override void Write(MemoryStreamEx writer) { Write(writer, (byte)SshPacketType.SSH_FXP_WRITE); Write(writer, this.requestId); Write(writer, this.handle, false); Write(writer, this.offset); Write(writer, this.data, this.dataOffset, this.dataLength, false); }
    #region Fields
    private Byte[] data;
    private int dataLength;
    private Byte[] handle;
    private long offset;
    private uint requestId;
    private int dataOffset;
    #endregion
}
#endregion
