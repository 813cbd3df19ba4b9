// Stand-in (see Sdk.cs): the message format of this folder, shared by the client and by the
// SmartIMS replacement server in stubs/SmartIMSServer.
//
// A message on the wire: "SIMB", a kind byte (1 request, 2 reply, 3 refusal), a flags byte (1 = body
// deflated), the client id (16 bytes), the library, interface and method names, then the body's
// length and the body. The body is a row of fields, each its name, a kind byte and its value;
// a reader takes them in the order they were written and checks name and kind.
using System;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Text;
using System.Xml;
using RemObjects.SDK.Types;

namespace RemObjects.SDK
{
    public class Serializer
    {
        protected enum FieldKind : byte { Ansi = 1, Utf8, Wide, Int32, Boolean, DateTime, Binary, Complex, Array, Xml }
        static readonly Encoding Ansi = Encoding.GetEncoding(28591);

        BinaryWriter writer = NewWriter();
        BinaryReader reader;

        static BinaryWriter NewWriter() => new BinaryWriter(new MemoryStream(), Encoding.UTF8);

        /// <summary>Fields are read in the order they were written.</summary>
        public bool RecordStrictOrder => true;

        protected byte[] Body => ((MemoryStream)writer.BaseStream).ToArray();
        protected void ResetBody() { writer = NewWriter(); reader = null; }
        protected void SetBodyToRead(byte[] body) { reader = new BinaryReader(new MemoryStream(body), Encoding.UTF8); }

        void Begin(string name, FieldKind kind) { writer.Write(name ?? ""); writer.Write((byte)kind); }

        BinaryReader Field(string name, FieldKind kind)
        {
            if (reader == null || reader.BaseStream.Position >= reader.BaseStream.Length)
                throw new InvalidOperationException($"The message holds no field {name} to read.");
            string found = reader.ReadString();
            var foundKind = (FieldKind)reader.ReadByte();
            if (found != (name ?? "") || foundKind != kind)
                throw new InvalidOperationException($"Expected field {name} ({kind}), found {found} ({foundKind}).");
            return reader;
        }

        void WriteText(string name, FieldKind kind, Encoding encoding, string value)
        {
            Begin(name, kind);
            if (value == null) { writer.Write(-1); return; }
            var bytes = encoding.GetBytes(value);
            writer.Write(bytes.Length);
            writer.Write(bytes);
        }

        string ReadText(string name, FieldKind kind, Encoding encoding)
        {
            var r = Field(name, kind);
            int length = r.ReadInt32();
            return length < 0 ? null : encoding.GetString(r.ReadBytes(length));
        }

        public void WriteAnsiString(string name, string value) => WriteText(name, FieldKind.Ansi, Ansi, value);
        public void WriteUtf8String(string name, string value) => WriteText(name, FieldKind.Utf8, Encoding.UTF8, value);
        public void WriteWideString(string name, string value) => WriteText(name, FieldKind.Wide, Encoding.Unicode, value);
        public void WriteInt32(string name, int value) { Begin(name, FieldKind.Int32); writer.Write(value); }
        public void WriteBoolean(string name, bool value) { Begin(name, FieldKind.Boolean); writer.Write(value); }
        public void WriteDateTime(string name, DateTime value) { Begin(name, FieldKind.DateTime); writer.Write(value.ToBinary()); }

        public string ReadAnsiString(string name) => ReadText(name, FieldKind.Ansi, Ansi);
        public string ReadUtf8String(string name) => ReadText(name, FieldKind.Utf8, Encoding.UTF8);
        public string ReadWideString(string name) => ReadText(name, FieldKind.Wide, Encoding.Unicode);
        public int ReadInt32(string name) => Field(name, FieldKind.Int32).ReadInt32();
        public bool ReadBoolean(string name) => Field(name, FieldKind.Boolean).ReadBoolean();
        public DateTime ReadDateTime(string name) => DateTime.FromBinary(Field(name, FieldKind.DateTime).ReadInt64());

        public XmlNode ReadXml(string name)
        {
            string text = ReadText(name, FieldKind.Xml, Encoding.UTF8);
            if (text == null) return null;
            var document = new XmlDocument();
            document.LoadXml(text);
            return document.DocumentElement;
        }

        /// <summary>Writes a string, number, flag, date, Binary, XmlNode, complex type or array of these.</summary>
        public void Write(string name, object value, Type type, StreamingFormat format)
        {
            // Only strings, Int32, Boolean, DateTime, XmlNode, Binary, complex types and arrays of
            // these are handled in this stub. Any other type, such as Int64, Double, Decimal or
            // Guid, throws NotSupportedException here, whereas the library's serializer also
            // writes those.
            if (type == typeof(string)) WriteString(name, (string)value, format);
            else if (type == typeof(int)) WriteInt32(name, (int)value);
            else if (type == typeof(bool)) WriteBoolean(name, (bool)value);
            else if (type == typeof(DateTime)) WriteDateTime(name, (DateTime)value);
            else if (typeof(XmlNode).IsAssignableFrom(type)) WriteText(name, FieldKind.Xml, Encoding.UTF8, ((XmlNode)value)?.OuterXml);
            else if (type == typeof(Binary))
            {
                Begin(name, FieldKind.Binary);
                if (value == null) { writer.Write(-1); return; }
                var bytes = ((Binary)value).ToArray();
                writer.Write(bytes.Length);
                writer.Write(bytes);
            }
            else if (type.IsArray)
            {
                Begin(name, FieldKind.Array);
                var array = (Array)value;
                writer.Write(array == null ? -1 : array.Length);
                if (array != null)
                    foreach (var item in array) Write("", item, type.GetElementType(), format);
            }
            else if (typeof(ComplexType).IsAssignableFrom(type))
            {
                Begin(name, FieldKind.Complex);
                writer.Write(value != null);
                ((ComplexType)value)?.WriteComplex(this);
            }
            else throw new NotSupportedException($"Type {type} cannot be written to a message.");
        }

        /// <summary>Reads what Write wrote; complex types are built through their RemotableAttribute's activator.</summary>
        public object Read(string name, Type type, StreamingFormat format)
        {
            // Reading has the same limit on types as Write. Any type not listed throws
            // NotSupportedException in this stub, unlike the library's serializer.
            if (type == typeof(string)) return ReadString(name, format);
            if (type == typeof(int)) return ReadInt32(name);
            if (type == typeof(bool)) return ReadBoolean(name);
            if (type == typeof(DateTime)) return ReadDateTime(name);
            if (typeof(XmlNode).IsAssignableFrom(type)) return ReadXml(name);
            if (type == typeof(Binary))
            {
                var r = Field(name, FieldKind.Binary);
                int length = r.ReadInt32();
                return length < 0 ? null : new Binary(r.ReadBytes(length));
            }
            if (type.IsArray)
            {
                int count = Field(name, FieldKind.Array).ReadInt32();
                if (count < 0) return null;
                var array = Array.CreateInstance(type.GetElementType(), count);
                for (int i = 0; i < count; i++) array.SetValue(Read("", type.GetElementType(), format), i);
                return array;
            }
            if (typeof(ComplexType).IsAssignableFrom(type))
            {
                if (!Field(name, FieldKind.Complex).ReadBoolean()) return null;
                var remotable = (RemotableAttribute)Attribute.GetCustomAttribute(type, typeof(RemotableAttribute));
                if (remotable?.ActivatorClass == null) throw new NotSupportedException($"Type {type} names no activator.");
                var activator = (ITypeActivator)System.Activator.CreateInstance(remotable.ActivatorClass);
                var item = (ComplexType)activator.CreateInstance();
                item.ReadComplex(this);
                return item;
            }
            throw new NotSupportedException($"Type {type} cannot be read from a message.");
        }

        void WriteString(string name, string value, StreamingFormat format)
        {
            if (format == StreamingFormat.Unicode) WriteWideString(name, value);
            else if (format == StreamingFormat.AnsiString) WriteAnsiString(name, value);
            else WriteUtf8String(name, value);
        }

        string ReadString(string name, StreamingFormat format)
        {
            if (format == StreamingFormat.Unicode) return ReadWideString(name);
            if (format == StreamingFormat.AnsiString) return ReadAnsiString(name);
            return ReadUtf8String(name);
        }
    }

    /// <summary>The binary message: a request written by a proxy, then the reply read back from it.</summary>
    public class BinMessage : Serializer, IMessage
    {
        const byte Request = 1, Reply = 2, Refusal = 3;
        static readonly byte[] Magic = Encoding.ASCII.GetBytes("SIMB");
        byte kind = Request;

        public Guid ClientID { get; set; } = Guid.NewGuid();
        public string LibraryName { get; private set; }
        public string InterfaceName { get; private set; }
        public string MessageName { get; private set; }
        public bool UseCompression { get; set; }
        public bool EnforceMaxMessageSize { get; set; }
        public int MaxMessageSize { get; set; } = int.MaxValue;
        public int MaxDecompressedMessageSize { get; set; } = int.MaxValue;

        void Initialize(byte messageKind, string libraryName, string interfaceName, string messageName)
        {
            ResetBody();
            kind = messageKind;
            LibraryName = libraryName;
            InterfaceName = interfaceName;
            MessageName = messageName;
        }

        public void InitializeRequestMessage(IClientChannel channel, string libraryName, string interfaceName, string messageName)
            => Initialize(Request, libraryName, interfaceName, messageName);

        /// <summary>Server side: starts the reply to a request read with ReadFromStream.</summary>
        public void InitializeResponseMessage(BinMessage request)
        {
            Initialize(Reply, request.LibraryName, request.InterfaceName, request.MessageName);
            ClientID = request.ClientID;
            UseCompression = request.UseCompression;
        }

        /// <summary>Server side: turns the reply into a refusal that the client raises as ServerException.</summary>
        public void InitializeExceptionMessage(BinMessage request, Exception error)
        {
            InitializeResponseMessage(request);
            kind = Refusal;
            WriteUtf8String("ExceptionClass", error.GetType().Name);
            WriteUtf8String("Message", error.Message);
        }

        public void FinalizeMessage() { }

        public void Clear() => Initialize(Request, null, null, null);

        public void WriteToStream(Stream stream)
        {
            var body = Body;
            if (UseCompression)
            {
                var packed = new MemoryStream();
                using (var deflate = new DeflateStream(packed, CompressionMode.Compress, true)) deflate.Write(body, 0, body.Length);
                body = packed.ToArray();
            }
            var w = new BinaryWriter(stream, Encoding.UTF8);
            w.Write(Magic);
            w.Write(kind);
            w.Write((byte)(UseCompression ? 1 : 0));
            w.Write(ClientID.ToByteArray());
            w.Write(LibraryName ?? "");
            w.Write(InterfaceName ?? "");
            w.Write(MessageName ?? "");
            w.Write(body.Length);
            w.Write(body);
            w.Flush();
        }

        /// <summary>Reads a whole message; a refusal is raised here as ServerException.</summary>
        public void ReadFromStream(Stream stream)
        {
            var r = new BinaryReader(stream, Encoding.UTF8);
            var magic = r.ReadBytes(Magic.Length);
            if (!magic.SequenceEqual(Magic)) throw new InvalidDataException("Not a SmartIMS binary message.");
            byte messageKind = r.ReadByte();
            bool compressed = r.ReadByte() == 1;
            ClientID = new Guid(r.ReadBytes(16));
            Initialize(messageKind, r.ReadString(), r.ReadString(), r.ReadString());
            UseCompression = compressed;
            int length = r.ReadInt32();
            if (EnforceMaxMessageSize && length > MaxMessageSize) throw new InvalidDataException($"Message of {length} bytes exceeds MaxMessageSize.");
            var body = r.ReadBytes(length);
            if (body.Length != length) throw new EndOfStreamException("The message ends early.");
            if (compressed)
            {
                var unpacked = new MemoryStream();
                using (var deflate = new DeflateStream(new MemoryStream(body), CompressionMode.Decompress)) deflate.CopyTo(unpacked);
                if (EnforceMaxMessageSize && unpacked.Length > MaxDecompressedMessageSize) throw new InvalidDataException("Message exceeds MaxDecompressedMessageSize.");
                body = unpacked.ToArray();
            }
            SetBodyToRead(body);
            if (messageKind == Refusal)
            {
                string serverClass = ReadUtf8String("ExceptionClass");
                throw new ServerException(ReadUtf8String("Message"), serverClass);
            }
        }
    }
}
