// Part of the SmartIMS replacement server (see Program.cs): turns the few T-SQL forms that the
// project's own SQL sends into SQLite before both front ends run it, and no others: the table hint
// WITH (NOLOCK), GetDate() (the local date and time), the dbo schema ([dbo]. and dbo.), N'...'
// literals, CLUSTERED, ON [PRIMARY], and
//   IF not exists (select * from dbo.sysobjects where id = object_id(N'[dbo].[T]') and
//   OBJECTPROPERTY(id, N'IsUserTable') = 1) BEGIN CREATE TABLE ... END
// as a create-if-missing. What stands inside a string literal is left as it is.
using System.Text.RegularExpressions;

static class TSql
{
    static readonly Regex Forms = new Regex(
        @"IF\s+not\s+exists\s*\(\s*select\s+\*\s+from\s+dbo\.sysobjects\s+where\s+id\s*=\s*object_id\(N'\[dbo\]\.\[\w+\]'\)\s+and\s+" +
        @"OBJECTPROPERTY\(id,\s*N'IsUserTable'\)\s*=\s*1\s*\)\s*BEGIN\s+CREATE\s+TABLE\b(?<table>.*?)\bEND\b" +
        @"|(?:\bN)?(?<text>'(?:[^']|'')*')|(?<now>\bGetDate\(\))|\s*\bWITH\s*\(\s*NOLOCK\s*\)|\[dbo\]\.|\bdbo\.|\bCLUSTERED\b|\bON\s+\[PRIMARY\]",
        RegexOptions.IgnoreCase | RegexOptions.Singleline);

    public static string ToSqlite(string sql) => Forms.Replace(sql, match =>
        match.Groups["table"].Success ? "CREATE TABLE IF NOT EXISTS" + ToSqlite(match.Groups["table"].Value)
        : match.Groups["text"].Success ? match.Groups["text"].Value
        : match.Groups["now"].Success ? "datetime('now', 'localtime')"
        : "");
}
