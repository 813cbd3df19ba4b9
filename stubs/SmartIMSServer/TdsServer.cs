// Stand-in for Microsoft SQL Server, which can't be had here, in the SmartIMS replacement server
// (see Program.cs): on 127.0.0.1, each connection on its own thread, it speaks the TDS 7.4 that
// Mono's System.Data.SqlClient uses, without encryption:
//   PRELOGIN       answered with encryption not supported and no MARS
//   LOGIN7         opens <data folder>/<database>.s3db, the database (Initial Catalog) being its
//                  name; a database that isn't there refuses the login. User and password are not
//                  checked: SQL Server's logins are not rebuilt.
//   SQL batch      runs the text on that database (after TSql.ToSqlite)
//   RPC            sp_executesql: runs its statement with its values bound (string, whole number,
//                  double, date)
// Rows come back as SQLite holds them: text (nvarchar(max)), integer (bigint), double (float) or
// NULL; an SQL error comes back as an ERROR token.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;

static class TdsServer
{
    const int PacketSize = 4096;
    const byte Done = 0xFD, DoneProc = 0xFE;
    static readonly byte[] Collation = { 0x09, 0x04, 0xD0, 0x00, 0x34 }; // Latin1_General_CI_AS
    static readonly Type[] Whole = { typeof(long), typeof(int), typeof(short), typeof(byte), typeof(bool) };
    static readonly Type[] Fraction = { typeof(double), typeof(float), typeof(decimal) };

    // VERSION 11.0, ENCRYPTION not supported, INSTOPT matched, THREADID empty, MARS off.
    static readonly byte[] PreLoginReply =
    {
        0x00, 0, 26, 0, 6, 0x01, 0, 32, 0, 1, 0x02, 0, 33, 0, 1, 0x03, 0, 34, 0, 0, 0x04, 0, 34, 0, 1, 0xFF,
        11, 0, 0, 0, 0, 0, 0x02, 0x00, 0x00
    };

    public static void Start(int port)
    {
        var listener = new TcpListener(IPAddress.Loopback, port);
        listener.Start();
        new Thread(() =>
        {
            while (true)
            {
                var client = listener.AcceptTcpClient();
                new Thread(() => Serve(client)) { IsBackground = true }.Start();
            }
        }) { IsBackground = true }.Start();
        Console.WriteLine($"SQL Server stand-in on 127.0.0.1:{port}");
    }

    static void Serve(TcpClient client)
    {
        using (client)
        using (var stream = client.GetStream())
        {
            Program.Session session = null;
            var reader = new BinaryReader(stream);
            for (byte[] message; (message = Read(reader, out byte type)) != null;)
            {
                var reply = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
                if (type == 0x12) reply.Write(PreLoginReply);
                else if (type == 0x10) session = Login(message, reply);
                else if (type == 0x01 && session != null) Run(session, Batch(message), new List<KeyValuePair<string, object>>(), reply, Done);
                else if (type == 0x03 && session != null) Rpc(session, message, reply);
                else continue;
                Send(stream, ((MemoryStream)reply.BaseStream).ToArray());
                if (session == null && type == 0x10) break;
            }
        }
    }

    // A message is one or more packets: type, status (bit 0 ends the message), big-endian length
    // including the 8-byte header, SPID, packet id, window. Null once the client has gone.
    static byte[] Read(BinaryReader reader, out byte type)
    {
        var message = new MemoryStream();
        byte[] header;
        do
        {
            type = 0;
            header = reader.ReadBytes(8);
            if (header.Length < 8) return null;
            type = header[0];
            byte[] data = reader.ReadBytes((header[2] << 8 | header[3]) - 8);
            message.Write(data, 0, data.Length);
        } while ((header[1] & 1) == 0);
        return message.ToArray();
    }

    static void Send(Stream stream, byte[] data)
    {
        int offset = 0;
        do
        {
            int size = Math.Min(data.Length - offset, PacketSize - 8), length = size + 8;
            byte last = (byte)(offset + size == data.Length ? 1 : 0);
            stream.Write(new byte[] { 0x04, last, (byte)(length >> 8), (byte)length, 0, 0, 1, 0 }, 0, 8);
            stream.Write(data, offset, size);
            offset += size;
        } while (offset < data.Length);
    }

    // LOGIN7 holds the database's offset and length (in characters) at bytes 68 and 70. The client
    // tries a login refused with 4060 once more after ConnectRetryInterval, as it does against SQL Server.
    static Program.Session Login(byte[] login, BinaryWriter reply)
    {
        string name = Encoding.Unicode.GetString(login, BitConverter.ToUInt16(login, 68), BitConverter.ToUInt16(login, 70) * 2);
        string database = Program.DatabaseFile(name);
        if (database == null)
        {
            Error(reply, 4060, $"Cannot open database \"{name}\" requested by the login. The login failed.");
            return null;
        }
        Token(reply, 0xE3, w => { w.Write((byte)1); BVarChar(w, name); BVarChar(w, ""); });
        Token(reply, 0xE3, w => { w.Write((byte)7); w.Write((byte)Collation.Length); w.Write(Collation); w.Write((byte)0); });
        Token(reply, 0xAD, w => { w.Write((byte)1); w.Write(new byte[] { 0x74, 0, 0, 4 }); BVarChar(w, "SmartIMS SQL Server stand-in"); w.Write(new byte[] { 11, 0, 0, 0 }); });
        WriteDone(reply, Done, 0, 0, 0);
        return new Program.Session { Database = database };
    }

    // A SQL batch: ALL_HEADERS (their whole length first) and then the text.
    static string Batch(byte[] message)
    {
        int headers = BitConverter.ToInt32(message, 0);
        return Encoding.Unicode.GetString(message, headers, message.Length - headers);
    }

    // sp_executesql, by its procedure id 10 or its name: the statement, the declaration of the
    // parameters, then their values.
    static void Rpc(Program.Session session, byte[] message, BinaryWriter reply)
    {
        var r = new BinaryReader(new MemoryStream(message), Encoding.Unicode);
        r.ReadBytes(r.ReadInt32() - 4);
        int nameLength = r.ReadUInt16();
        string procedure = nameLength == 0xFFFF ? (r.ReadUInt16() == 10 ? "sp_executesql" : "") : new string(r.ReadChars(nameLength));
        r.ReadUInt16();
        var values = new List<KeyValuePair<string, object>>();
        while (r.BaseStream.Position < r.BaseStream.Length) values.Add(Parameter(r));
        if (!procedure.Equals("sp_executesql", StringComparison.OrdinalIgnoreCase))
            Error(reply, 2812, $"Could not find stored procedure '{procedure}'.", DoneProc);
        else Run(session, (string)values[0].Value, values.Skip(2).ToList(), reply, DoneProc);
    }

    static KeyValuePair<string, object> Parameter(BinaryReader r)
    {
        string name = new string(r.ReadChars(r.ReadByte()));
        r.ReadByte();
        byte type = r.ReadByte();
        object value;
        if (type == 0xE7)
        {
            int max = r.ReadUInt16();
            r.ReadBytes(Collation.Length);
            if (max == 0xFFFF) value = Plp(r);
            else value = r.ReadUInt16() is ushort length && length != 0xFFFF ? Encoding.Unicode.GetString(r.ReadBytes(length)) : null;
        }
        else if (type == 0x26 || type == 0x68 || type == 0x6D || type == 0x6F)
        {
            r.ReadByte();
            int length = r.ReadByte();
            if (length == 0) value = null;
            else if (type == 0x26) value = length == 1 ? r.ReadByte() : length == 2 ? r.ReadInt16() : length == 4 ? r.ReadInt32() : r.ReadInt64();
            else if (type == 0x68) value = r.ReadByte() != 0;
            else if (type == 0x6D) value = length == 4 ? r.ReadSingle() : r.ReadDouble();
            else value = new DateTime(1900, 1, 1).AddDays(r.ReadInt32()).AddTicks(r.ReadUInt32() * 100000L / 3);
        }
        else throw new NotSupportedException($"Parameter {name}: TDS type 0x{type:X2} is not served by the SQL Server stand-in.");
        return new KeyValuePair<string, object>(name, value);
    }

    // A partly length-prefixed value: its whole length (all ones for NULL), then chunks, each with
    // its length, up to one of length 0.
    static string Plp(BinaryReader r)
    {
        if (r.ReadUInt64() == ulong.MaxValue) return null;
        var text = new MemoryStream();
        for (int length; (length = r.ReadInt32()) != 0;) text.Write(r.ReadBytes(length), 0, length);
        return Encoding.Unicode.GetString(text.ToArray());
    }

    static void Run(Program.Session session, string sql, List<KeyValuePair<string, object>> values, BinaryWriter reply, byte done)
    {
        var results = new BinaryWriter(new MemoryStream(), Encoding.Unicode);
        try
        {
            using (var command = Program.Command(session, sql))
            {
                foreach (var value in values) command.Parameters.AddWithValue(value.Key, value.Value ?? DBNull.Value);
                using (var reader = command.ExecuteReader())
                {
                    do if (reader.FieldCount > 0) Rows(reader, results);
                    while (reader.NextResult());
                    int affected = reader.RecordsAffected;
                    reply.Write(((MemoryStream)results.BaseStream).ToArray());
                    WriteDone(reply, done, (ushort)(affected >= 0 ? 0x10 : 0), 0, Math.Max(affected, 0));
                }
            }
        }
        catch (Exception e)
        {
            Error(reply, 50000, e.Message, done);
        }
    }

    // COLMETADATA, a ROW per row and a DONE with the row count. A column is bigint when all its
    // values are whole numbers, float when all are numbers, else nvarchar(max).
    static void Rows(Mono.Data.Sqlite.SqliteDataReader reader, BinaryWriter w)
    {
        var rows = new List<object[]>();
        while (reader.Read()) rows.Add(Program.Values(reader));
        var kinds = Enumerable.Range(0, reader.FieldCount).Select(i =>
        {
            var types = rows.Select(row => row[i]).Where(v => !(v is DBNull)).Select(v => v.GetType()).DefaultIfEmpty(reader.GetFieldType(i)).ToList();
            return types.All(Whole.Contains) ? 'i' : types.All(t => Whole.Contains(t) || Fraction.Contains(t)) ? 'f' : 's';
        }).ToArray();
        w.Write((byte)0x81);
        w.Write((ushort)kinds.Length);
        for (int i = 0; i < kinds.Length; i++)
        {
            w.Write(0);
            w.Write((ushort)1);
            if (kinds[i] == 's') { w.Write((byte)0xE7); w.Write((ushort)0xFFFF); w.Write(Collation); }
            else w.Write(new byte[] { (byte)(kinds[i] == 'i' ? 0x26 : 0x6D), 8 });
            BVarChar(w, reader.GetName(i));
        }
        foreach (var row in rows)
        {
            w.Write((byte)0xD1);
            for (int i = 0; i < kinds.Length; i++)
            {
                if (kinds[i] != 's') w.Write((byte)(row[i] is DBNull ? 0 : 8));
                if (row[i] is DBNull) { if (kinds[i] == 's') w.Write(ulong.MaxValue); }
                else if (kinds[i] == 'i') w.Write(Convert.ToInt64(row[i]));
                else if (kinds[i] == 'f') w.Write(Convert.ToDouble(row[i]));
                else
                {
                    byte[] text = Encoding.Unicode.GetBytes(row[i] is DateTime at ? at.ToString("yyyy-MM-dd HH:mm:ss.FFFFFFF", CultureInfo.InvariantCulture) : Convert.ToString(row[i], CultureInfo.InvariantCulture));
                    w.Write((ulong)text.Length);
                    if (text.Length > 0) { w.Write(text.Length); w.Write(text); }
                    w.Write(0);
                }
            }
        }
        WriteDone(w, Done, 0x11, 0xC1, rows.Count);
    }

    static void Error(BinaryWriter reply, int number, string message, byte done = Done)
    {
        Token(reply, 0xAA, w => { w.Write(number); w.Write((byte)1); w.Write((byte)16); w.Write((ushort)message.Length); w.Write(Encoding.Unicode.GetBytes(message)); BVarChar(w, "127.0.0.1"); BVarChar(w, ""); w.Write(1); });
        WriteDone(reply, done, 0x02, 0, 0);
    }

    static void WriteDone(BinaryWriter w, byte token, ushort status, ushort command, long count)
    {
        w.Write(token);
        w.Write(status);
        w.Write(command);
        w.Write(count);
    }

    // A token with a 2-byte length before its body.
    static void Token(BinaryWriter w, byte token, Action<BinaryWriter> body)
    {
        var buffer = new MemoryStream();
        body(new BinaryWriter(buffer, Encoding.Unicode));
        w.Write(token);
        w.Write((ushort)buffer.Length);
        buffer.WriteTo(w.BaseStream);
    }

    static void BVarChar(BinaryWriter w, string text)
    {
        w.Write((byte)text.Length);
        w.Write(Encoding.Unicode.GetBytes(text));
    }
}
