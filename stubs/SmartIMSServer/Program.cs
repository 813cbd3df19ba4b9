// Replacement for the SmartIMS application server, which can't be had: a small HTTP server on
// 127.0.0.1 that answers, in the message format of stubs/RemObjects, the calls that GalleFen
// and SmartIMSClientSocketConLib make:
//   Login / Logout             against the AcUser table (UserID, Password) of the database that
//                              the connection name names: <data folder>/<connection name>.s3db
//   CustomSQLGetData           runs the SQL there and returns the table "SQLResult" in a Binary
//   CustomSQLExecuteCommand    runs the SQL there and returns the number of rows affected
//   UploadDataToServer         records the upload in that database's AcUploadLog and acknowledges it
// A session belongs to the client id of the message that logged in; the data calls need one.
// Every other method is refused, and a licence method always refuses. Given a third argument, the
// program also stands in for SQL Server on that port (TdsServer.cs), on the same databases; both
// turn the project's T-SQL into SQLite (TSql.cs).
//
//   mono SmartIMSServer.exe <port> [<data folder> [<SQL Server port>]]
using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Net;
using Mono.Data.Sqlite;
using RemObjects.DataAbstract;
using RemObjects.DataAbstract.Server;
using RemObjects.SDK;
using RemObjects.SDK.Types;

static class Program
{
    static readonly string[] DataServices = { "SmartBELDEMEXService", "SmartLicenseService", "SmartIMSService", "SmartIMSClientSocketService" };
    static readonly string[] LoginServices = { "SmartLicenseMultiDBLoginService", "SmartMultiDBLoginService" };
    static readonly string[] LicenceMethods = { "CheckLicense", "CheckUserCount", "LicenseFileEncrypt", "GetGalsaroLicenseInfo", "CheckProduct", "CheckCover" };

    internal class Session { public string UserID, Database; }

    static readonly Dictionary<Guid, Session> sessions = new Dictionary<Guid, Session>();
    static string dataFolder;

    static int Main(string[] args)
    {
        if (args.Length < 1 || !int.TryParse(args[0], out int port))
        {
            Console.Error.WriteLine("usage: SmartIMSServer.exe <port> [<data folder> [<SQL Server port>]]");
            return 2;
        }
        dataFolder = Path.GetFullPath(args.Length > 1 ? args[1] : ".");
        if (args.Length > 2) TdsServer.Start(int.Parse(args[2]));
        var listener = new HttpListener();
        listener.Prefixes.Add($"http://127.0.0.1:{port}/");
        listener.Start();
        Console.WriteLine($"SmartIMS replacement server on http://127.0.0.1:{port}/bin, databases in {dataFolder}");
        while (true)
        {
            var context = listener.GetContext();
            var request = new BinMessage();
            var reply = new BinMessage();
            try
            {
                request.ReadFromStream(context.Request.InputStream);
                reply.InitializeResponseMessage(request);
                Serve(request, reply);
                Console.WriteLine($"{request.InterfaceName}.{request.MessageName}: done");
            }
            catch (Exception e)
            {
                reply.InitializeExceptionMessage(request, e);
                context.Response.StatusCode = 500;
                Console.WriteLine($"{request.InterfaceName}.{request.MessageName}: refused: {e.Message}");
            }
            var body = new MemoryStream();
            reply.WriteToStream(body);
            context.Response.ContentType = "application/octet-stream";
            context.Response.ContentLength64 = body.Length;
            body.WriteTo(context.Response.OutputStream);
            context.Response.Close();
        }
    }

    static void Serve(BinMessage request, BinMessage reply)
    {
        string service = request.InterfaceName, method = request.MessageName;
        if (LoginServices.Contains(service) && method == "Login") Login(request, reply);
        else if (LoginServices.Contains(service) && method == "Logout") sessions.Remove(request.ClientID);
        else if (DataServices.Contains(service) && method == "CustomSQLGetData") GetData(SessionOf(request), request, reply);
        else if (DataServices.Contains(service) && method == "CustomSQLExecuteCommand")
        {
            using (var command = Command(SessionOf(request), request.ReadUtf8String("aSQLText")))
                reply.WriteInt32("Result", command.ExecuteNonQuery());
        }
        else if (service == "SmartIMSClientSocketService" && method == "UploadDataToServer") Upload(SessionOf(request), request, reply);
        else if (LicenceMethods.Any(name => method.StartsWith(name, StringComparison.Ordinal)))
            throw new UnauthorizedAccessException($"{method}: this server holds no licence and refuses every licence call.");
        else throw new NotSupportedException($"{service}.{method} is not served by the SmartIMS replacement server.");
    }

    // The client lowercases a password before encrypting it, so the stored password is the encrypted
    // text of the lowercased password, compared as it is.
    static void Login(BinMessage request, BinMessage reply)
    {
        string user = request.ReadUtf8String("aUserID"), password = request.ReadUtf8String("aPassword");
        string database = DatabaseFile(request.ReadUtf8String("aConnectionName") ?? "");
        UserInfo info = null;
        sessions.Remove(request.ClientID);
        if (database != null)
        {
            var session = new Session { UserID = user, Database = database };
            using (var command = Command(session, "SELECT Password FROM AcUser WHERE UserID = @user COLLATE NOCASE"))
            {
                command.Parameters.AddWithValue("@user", user);
                if (command.ExecuteScalar() is string stored && stored == password)
                {
                    sessions[request.ClientID] = session;
                    info = new UserInfo { UserID = user, SessionID = request.ClientID.ToString() };
                }
            }
        }
        reply.WriteBoolean("Result", info != null);
        reply.Write("aUserInfo", info, typeof(UserInfo), StreamingFormat.Default);
    }

    // The table always carries its columns, so aIncludeSchema changes nothing; aMaxRecords -1 is all rows.
    static void GetData(Session session, BinMessage request, BinMessage reply)
    {
        string sql = request.ReadUtf8String("aSQLText");
        request.ReadBoolean("aIncludeSchema");
        int maxRecords = request.ReadInt32("aMaxRecords");
        var table = new DataTable("SQLResult");
        using (var command = Command(session, sql))
        using (var reader = command.ExecuteReader())
        {
            // Mono.Data.Sqlite reads a declared REAL as float; SQLite stores it as a double.
            for (int i = 0; i < reader.FieldCount; i++) table.Columns.Add(reader.GetName(i), reader.GetFieldType(i) == typeof(float) ? typeof(double) : reader.GetFieldType(i));
            while ((maxRecords < 0 || table.Rows.Count < maxRecords) && reader.Read()) table.Rows.Add(Values(reader));
        }
        var result = new Binary();
        new Bin2DataStreamer().WriteDataTable(result, table);
        reply.Write("Result", result, typeof(Binary), StreamingFormat.Default);
    }

    // The values of the reader's row, a REAL as the double that SQLite stores.
    internal static object[] Values(SqliteDataReader reader)
    {
        var values = new object[reader.FieldCount];
        reader.GetValues(values);
        for (int i = 0; i < values.Length; i++) if (values[i] is float) values[i] = reader.GetDouble(i);
        return values;
    }

    static void Upload(Session session, BinMessage request, BinMessage reply)
    {
        using (var command = Command(session, "CREATE TABLE IF NOT EXISTS AcUploadLog (UploadID INTEGER PRIMARY KEY AUTOINCREMENT, UserID TEXT, ClientID TEXT, UploadedAt TEXT); " +
            "INSERT INTO AcUploadLog (UserID, ClientID, UploadedAt) VALUES (@user, @client, @at); SELECT last_insert_rowid();"))
        {
            command.Parameters.AddWithValue("@user", session.UserID);
            command.Parameters.AddWithValue("@client", request.ClientID.ToString());
            command.Parameters.AddWithValue("@at", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss"));
            reply.WriteUtf8String("Result", $"Upload {command.ExecuteScalar()} received from {session.UserID}.");
        }
    }

    static Session SessionOf(BinMessage request)
    {
        if (sessions.TryGetValue(request.ClientID, out var session)) return session;
        throw new UnauthorizedAccessException("Not logged in: call Login first.");
    }

    // The database that a name names, <data folder>/<name>.s3db, or null when there is none.
    internal static string DatabaseFile(string name)
    {
        string database = Path.Combine(dataFolder, name + ".s3db");
        return name != "" && Path.GetFileName(name) == name && File.Exists(database) ? database : null;
    }

    // The command owns its connection and closes it when disposed. A text of white space alone runs
    // as no statement, as on SQL Server: an unknown PRAGMA, which SQLite ignores, for it gives no
    // columns, no rows and no error, where SQLite refuses an empty statement.
    internal static SqliteCommand Command(Session session, string sql)
    {
        var connection = new SqliteConnection($"Data Source={session.Database};Version=3;");
        connection.Open();
        var command = new SqliteCommand(string.IsNullOrWhiteSpace(sql) ? "PRAGMA empty_batch" : TSql.ToSqlite(sql), connection);
        command.Disposed += (sender, e) => connection.Dispose();
        return command;
    }
}
