// Stand-in (see Sdk.cs): the Data Abstract client classes that 001 and 002 use: the table streamer,
// the remote data adapter, and the standard data and multi-database login service proxies.
using System;
using System.Data;
using System.IO;
using System.Text;
using RemObjects.SDK;
using RemObjects.SDK.Types;

namespace RemObjects.DataAbstract
{
    /// <summary>
    /// Tables in a Binary: for each, its name, its columns (name and type code), its row count, then
    /// each row's values (a presence flag, then the value as its column's type).
    /// </summary>
    public class Bin2DataStreamer
    {
        public void WriteDataTable(Binary data, DataTable table)
        {
            var w = new BinaryWriter(data, Encoding.UTF8);
            w.Write(table.TableName);
            w.Write(table.Columns.Count);
            foreach (DataColumn column in table.Columns)
            {
                w.Write(column.ColumnName);
                w.Write((int)CodeOf(column.DataType));
            }
            w.Write(table.Rows.Count);
            foreach (DataRow row in table.Rows)
                foreach (DataColumn column in table.Columns)
                {
                    object value = row[column];
                    w.Write(value != DBNull.Value);
                    if (value != DBNull.Value) WriteValue(w, CodeOf(column.DataType), value);
                }
            w.Flush();
        }

        /// <summary>Finds the table named tableName in data and adds its columns and/or rows to destination.</summary>
        public void ReadDataTable(Binary data, string tableName, DataTable destination, bool applySchema, bool applyData)
        {
            data.Position = 0;
            var r = new BinaryReader(data, Encoding.UTF8);
            while (data.Position < data.Length)
            {
                string name = r.ReadString();
                var names = new string[r.ReadInt32()];
                var codes = new TypeCode[names.Length];
                for (int i = 0; i < names.Length; i++) { names[i] = r.ReadString(); codes[i] = (TypeCode)r.ReadInt32(); }
                bool wanted = string.Equals(name, tableName, StringComparison.OrdinalIgnoreCase);
                if (wanted && applySchema)
                    for (int i = 0; i < names.Length; i++)
                        if (!destination.Columns.Contains(names[i])) destination.Columns.Add(names[i], TypeOf(codes[i]));
                int rows = r.ReadInt32();
                for (int n = 0; n < rows; n++)
                {
                    DataRow row = wanted && applyData ? destination.NewRow() : null;
                    for (int i = 0; i < names.Length; i++)
                    {
                        object value = r.ReadBoolean() ? ReadValue(r, codes[i]) : DBNull.Value;
                        if (row != null && destination.Columns.Contains(names[i])) row[names[i]] = value;
                    }
                    if (row != null) destination.Rows.Add(row);
                }
                if (wanted)
                {
                    if (applyData) destination.AcceptChanges();
                    return;
                }
            }
            throw new InvalidDataException($"The data holds no table {tableName}.");
        }

        static TypeCode CodeOf(Type type)
        {
            if (type == typeof(byte[])) return TypeCode.Object;
            var code = Type.GetTypeCode(type);
            switch (code)
            {
                case TypeCode.Boolean: case TypeCode.Int32: case TypeCode.Int64: case TypeCode.Double:
                case TypeCode.Decimal: case TypeCode.DateTime: return code;
                case TypeCode.Byte: case TypeCode.SByte: case TypeCode.Int16: case TypeCode.UInt16: return TypeCode.Int32;
                case TypeCode.UInt32: case TypeCode.UInt64: return TypeCode.Int64;
                case TypeCode.Single: return TypeCode.Double;
                default: return TypeCode.String;
            }
        }

        static Type TypeOf(TypeCode code) => code == TypeCode.Object ? typeof(byte[]) : Type.GetType("System." + code);

        static void WriteValue(BinaryWriter w, TypeCode code, object value)
        {
            switch (code)
            {
                case TypeCode.Boolean: w.Write(Convert.ToBoolean(value)); break;
                case TypeCode.Int32: w.Write(Convert.ToInt32(value)); break;
                case TypeCode.Int64: w.Write(Convert.ToInt64(value)); break;
                case TypeCode.Double: w.Write(Convert.ToDouble(value)); break;
                case TypeCode.Decimal: w.Write(Convert.ToDecimal(value)); break;
                case TypeCode.DateTime: w.Write(Convert.ToDateTime(value).ToBinary()); break;
                case TypeCode.Object: var bytes = (byte[])value; w.Write(bytes.Length); w.Write(bytes); break;
                default: w.Write(Convert.ToString(value, System.Globalization.CultureInfo.InvariantCulture)); break;
            }
        }

        static object ReadValue(BinaryReader r, TypeCode code)
        {
            switch (code)
            {
                case TypeCode.Boolean: return r.ReadBoolean();
                case TypeCode.Int32: return r.ReadInt32();
                case TypeCode.Int64: return r.ReadInt64();
                case TypeCode.Double: return r.ReadDouble();
                case TypeCode.Decimal: return r.ReadDecimal();
                case TypeCode.DateTime: return DateTime.FromBinary(r.ReadInt64());
                case TypeCode.Object: return r.ReadBytes(r.ReadInt32());
                default: return r.ReadString();
            }
        }
    }

    /// <summary>Holds the service and streamer that remote tables go through.</summary>
    public class RemoteDataAdapter
    {
        public IRemoteService RemoteService { get; set; }
        public Bin2DataStreamer DataStreamer { get; set; }
        public bool DynamicSelect { get; set; }
    }
}

namespace RemObjects.DataAbstract.Server
{
    /// <summary>The session that a login opened: its user and session id.</summary>
    [Remotable(ActivatorClass = typeof(UserInfo_Activator))]
    public class UserInfo : ComplexType
    {
        public string UserID { get; set; }
        public string SessionID { get; set; }

        public override void ReadComplex(Serializer serializer)
        {
            UserID = serializer.ReadUtf8String("UserID");
            SessionID = serializer.ReadUtf8String("SessionID");
        }

        public override void WriteComplex(Serializer serializer)
        {
            serializer.WriteUtf8String("UserID", UserID);
            serializer.WriteUtf8String("SessionID", SessionID);
        }
    }

    public class UserInfo_Activator : TypeActivator
    {
        public override object CreateInstance() => new UserInfo();
    }

    public interface IDataAbstractService : IROService { }
    public interface IDataAbstractService_Async : IROService_Async { }

    public class DataAbstractService_Proxy : Proxy, IDataAbstractService
    {
        public DataAbstractService_Proxy(IMessage message, IClientChannel clientChannel) : base(message, clientChannel) { }
        public DataAbstractService_Proxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName) : base(message, clientChannel, overrideInterfaceName) { }
        public DataAbstractService_Proxy(IRemoteService remoteService) : base(remoteService) { }
        public DataAbstractService_Proxy(IRemoteService remoteService, string overrideInterfaceName) : base(remoteService, overrideInterfaceName) { }
        public DataAbstractService_Proxy(Uri uri) : base(uri) { }
        public DataAbstractService_Proxy(string url) : base(url) { }
    }

    public class DataAbstractService_AsyncProxy : AsyncProxy, IDataAbstractService_Async
    {
        public DataAbstractService_AsyncProxy(IMessage message, IClientChannel clientChannel) : base(message, clientChannel) { }
        public DataAbstractService_AsyncProxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName) : base(message, clientChannel, overrideInterfaceName) { }
        public DataAbstractService_AsyncProxy(IRemoteService remoteService) : base(remoteService) { }
        public DataAbstractService_AsyncProxy(IRemoteService remoteService, string overrideInterfaceName) : base(remoteService, overrideInterfaceName) { }
        public DataAbstractService_AsyncProxy(Uri uri) : base(uri) { }
        public DataAbstractService_AsyncProxy(string url) : base(url) { }
    }

    /// <summary>Login to one of the server's databases, named by aConnectionName; Logout ends the session.</summary>
    public interface IMultiDbLoginServiceV5 : IROService
    {
        bool Login(string aUserID, string aPassword, string aConnectionName, ref UserInfo aUserInfo);
        void Logout();
    }

    public interface IMultiDbLoginServiceV5_Async : IROService_Async { }

    public class MultiDbLoginServiceV5_Proxy : Proxy, IMultiDbLoginServiceV5
    {
        public MultiDbLoginServiceV5_Proxy(IMessage message, IClientChannel clientChannel) : base(message, clientChannel) { }
        public MultiDbLoginServiceV5_Proxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName) : base(message, clientChannel, overrideInterfaceName) { }
        public MultiDbLoginServiceV5_Proxy(IRemoteService remoteService) : base(remoteService) { }
        public MultiDbLoginServiceV5_Proxy(IRemoteService remoteService, string overrideInterfaceName) : base(remoteService, overrideInterfaceName) { }
        public MultiDbLoginServiceV5_Proxy(Uri uri) : base(uri) { }
        public MultiDbLoginServiceV5_Proxy(string url) : base(url) { }

        public virtual bool Login(string aUserID, string aPassword, string aConnectionName, ref UserInfo aUserInfo)
        {
            IMessage message = ___GetMessage();
            try
            {
                message.InitializeRequestMessage(ClientChannel, "DataAbstract", ActiveInterfaceName, "Login");
                message.WriteUtf8String("aUserID", aUserID);
                message.WriteUtf8String("aPassword", aPassword);
                message.WriteUtf8String("aConnectionName", aConnectionName);
                message.FinalizeMessage();
                ClientChannel.Dispatch(message);
                bool result = message.ReadBoolean("Result");
                aUserInfo = (UserInfo)message.Read("aUserInfo", typeof(UserInfo), StreamingFormat.Default);
                return result;
            }
            finally { ___ClearMessage(message); }
        }

        public virtual void Logout()
        {
            IMessage message = ___GetMessage();
            try
            {
                message.InitializeRequestMessage(ClientChannel, "DataAbstract", ActiveInterfaceName, "Logout");
                message.FinalizeMessage();
                ClientChannel.Dispatch(message);
            }
            finally { ___ClearMessage(message); }
        }
    }

    public class MultiDbLoginServiceV5_AsyncProxy : AsyncProxy, IMultiDbLoginServiceV5_Async
    {
        public MultiDbLoginServiceV5_AsyncProxy(IMessage message, IClientChannel clientChannel) : base(message, clientChannel) { }
        public MultiDbLoginServiceV5_AsyncProxy(IMessage message, IClientChannel clientChannel, string overrideInterfaceName) : base(message, clientChannel, overrideInterfaceName) { }
        public MultiDbLoginServiceV5_AsyncProxy(IRemoteService remoteService) : base(remoteService) { }
        public MultiDbLoginServiceV5_AsyncProxy(IRemoteService remoteService, string overrideInterfaceName) : base(remoteService, overrideInterfaceName) { }
        public MultiDbLoginServiceV5_AsyncProxy(Uri uri) : base(uri) { }
        public MultiDbLoginServiceV5_AsyncProxy(string url) : base(url) { }
    }
}
