// Stand-in for SQL Server, which these machines lack. An ADO.NET provider registered in the config
// file as "SqlServerStandIn" and chosen by the setting SqlClientProvider: each catalog named by
// "Initial Catalog" is a SQLite database file (Mono.Data.Sqlite) in the folder of the setting
// SqlServerStandIn.Folder, made from the schema script of the setting SqlServerStandIn.Schema when it
// is new. The T-SQL that the project sends (TOP n, TOP(n), GETDATE(), DATEDIFF(s, a, b), joins whose
// ON clauses come later, CONVERT(char(n), date, 120), (max) types, GO batches) is rewritten into
// SQLite's, and integers come back as Int32, as SQL Server's int and COUNT give them.
using System;
using System.Collections.Generic;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace SqlServerStandIn
{
    public sealed class StandInFactory : DbProviderFactory
    {
        public static readonly StandInFactory Instance = new StandInFactory();
        public override DbConnection CreateConnection() { return new StandInConnection(); }
        public override DbCommand CreateCommand() { return new StandInCommand(); }
        public override DbParameter CreateParameter() { return new SqliteParameter(); }
        public override DbDataAdapter CreateDataAdapter() { return new StandInDataAdapter(); }
    }

    public sealed class StandInDataAdapter : DbDataAdapter { }

    public sealed class StandInConnection : DbConnection
    {
        static readonly object SchemaLock = new object();
        internal readonly SqliteConnection Sqlite = new SqliteConnection();
        string _connectionString = "";
        string _catalog = "";

        public override string ConnectionString
        {
            get { return _connectionString; }
            set
            {
                _connectionString = value ?? "";
                var builder = new DbConnectionStringBuilder { ConnectionString = _connectionString };
                _catalog = builder.ContainsKey("Initial Catalog") ? builder["Initial Catalog"].ToString() : "master";
            }
        }
        public override string Database { get { return _catalog; } }
        public override string DataSource { get { return DatabaseFile(); } }
        public override string ServerVersion { get { return Sqlite.ServerVersion; } }
        public override ConnectionState State { get { return Sqlite.State; } }
        public override void ChangeDatabase(string databaseName) { throw new NotSupportedException(); }
        public override void Close() { Sqlite.Close(); }
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) { return Sqlite.BeginTransaction(isolationLevel); }
        protected override DbCommand CreateDbCommand() { return new StandInCommand { Connection = this }; }

        static string Setting(string name, string fallback)
        {
            string value = ConfigurationManager.AppSettings[name] ?? fallback;
            return Path.Combine(AppDomain.CurrentDomain.BaseDirectory, value);
        }

        string DatabaseFile()
        {
            return Path.Combine(Setting("SqlServerStandIn.Folder", "Data"), _catalog + ".db");
        }

        public override void Open()
        {
            string file = DatabaseFile();
            lock (SchemaLock)
            {
                bool isNew = !File.Exists(file);
                Directory.CreateDirectory(Path.GetDirectoryName(file));
                Sqlite.ConnectionString = "Data Source=" + file + ";Default Timeout=30";
                Sqlite.Open();
                if (!isNew) return;
                string script = File.ReadAllText(Setting("SqlServerStandIn.Schema", "Automation.sql"));
                foreach (string batch in Regex.Split(script, @"^\s*GO\s*$", RegexOptions.Multiline | RegexOptions.IgnoreCase))
                    if (batch.Trim().Length > 0)
                        using (var create = new SqliteCommand(Translator.ToSqlite(batch), Sqlite))
                            create.ExecuteNonQuery();
            }
        }

        protected override void Dispose(bool disposing)
        {
            if (disposing) Sqlite.Dispose();
            base.Dispose(disposing);
        }
    }

    public sealed class StandInCommand : DbCommand
    {
        readonly SqliteCommand _sqlite = new SqliteCommand();
        StandInConnection _connection;

        public override string CommandText { get; set; }
        public override int CommandTimeout { get { return _sqlite.CommandTimeout; } set { _sqlite.CommandTimeout = value; } }
        public override CommandType CommandType { get; set; }
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbConnection DbConnection
        {
            get { return _connection; }
            set { _connection = (StandInConnection)value; }
        }
        protected override DbParameterCollection DbParameterCollection { get { return _sqlite.Parameters; } }
        protected override DbTransaction DbTransaction { get; set; }
        public override void Cancel() { _sqlite.Cancel(); }
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() { return new SqliteParameter(); }

        SqliteCommand Sqlite()
        {
            _sqlite.Connection = _connection.Sqlite;
            _sqlite.CommandText = Translator.ToSqlite(CommandText);
            return _sqlite;
        }

        public override int ExecuteNonQuery() { return Sqlite().ExecuteNonQuery(); }

        public override object ExecuteScalar() { return Sqlite().ExecuteScalar(); }

        /// <summary>
        /// Reads every row first, so that each column gets the type of its values: SQLite types each
        /// value, not each column of an expression.
        /// </summary>
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior)
        {
            var table = new DataTable();
            using (SqliteDataReader reader = Sqlite().ExecuteReader())
            {
                var rows = new List<object[]>();
                while (reader.Read())
                {
                    var row = new object[reader.FieldCount];
                    reader.GetValues(row);
                    rows.Add(row);
                }
                for (int i = 0; i < reader.FieldCount; i++)
                {
                    var values = rows.Select(r => r[i]).Where(v => !(v is DBNull)).ToList();
                    Type type = values.Count > 0 ? values[0].GetType() : reader.GetFieldType(i);
                    if (values.Count > 0 && values.All(v => v is long || v is int || v is double))
                        type = values.Any(v => v is double) ? typeof(double)
                             : values.All(v => !(v is long) || ((long)v >= int.MinValue && (long)v <= int.MaxValue)) ? typeof(int) : typeof(long);
                    table.Columns.Add(reader.GetName(i), type);
                }
                foreach (object[] row in rows) table.Rows.Add(row);
            }
            return table.CreateDataReader();
        }
    }

    /// <summary>Rewrites the T-SQL forms that the project sends into SQLite's.</summary>
    public static class Translator
    {
        const string Literal = @"'(?:[^']|'')*'";

        public static string ToSqlite(string sql)
        {
            sql = Regex.Replace(sql, @"\(\s*max\s*\)", "", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"GETDATE\s*\(\s*\)", "datetime('now','localtime')", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"DATEDIFF\s*\(\s*s\s*,\s*([^,()]+?)\s*,\s*([^,()]+(?:\('now','localtime'\))?)\s*\)",
                "(strftime('%s', $2) - strftime('%s', $1))", RegexOptions.IgnoreCase);
            sql = Regex.Replace(sql, @"CONVERT\s*\(\s*n?(?:var)?char\s*\(\s*(\d+)\s*\)\s*,\s*([^,()]+?)\s*,\s*120\s*\)",
                "substr($2, 1, $1)", RegexOptions.IgnoreCase);
            return NestJoins(Top(sql));
        }

        /// <summary>SELECT [DISTINCT] TOP n ... becomes SELECT [DISTINCT] ... LIMIT n at the end of its query.</summary>
        static string Top(string sql)
        {
            var top = new Regex(@"\bSELECT\s+(DISTINCT\s+)?TOP\s*(?:\(\s*(\d+)\s*\)|(\d+))", RegexOptions.IgnoreCase);
            Match m;
            while ((m = top.Match(sql)).Success)
            {
                string limit = m.Groups[2].Success ? m.Groups[2].Value : m.Groups[3].Value;
                int end = m.Index + m.Length, depth = 0;
                bool quoted = false;
                for (; end < sql.Length; end++)
                {
                    char c = sql[end];
                    if (c == '\'') quoted = !quoted;
                    else if (!quoted && c == '(') depth++;
                    else if (!quoted && c == ')' && depth-- == 0) break;
                }
                sql = sql.Substring(0, m.Index) + "SELECT " + m.Groups[1].Value + sql.Substring(m.Index + m.Length, end - m.Index - m.Length)
                    + " LIMIT " + limit + sql.Substring(end);
            }
            return sql;
        }

        /// <summary>
        /// "A JOIN B JOIN C ON x ON y": an ON closes the latest JOIN that has none, so a JOIN whose
        /// table is followed by another JOIN gets its right side in parentheses: "A JOIN (B JOIN C ON x) ON y".
        /// </summary>
        static string NestJoins(string sql)
        {
            var edits = new List<KeyValuePair<int, string>>();
            var open = new Stack<bool>();
            var next = new Regex(@"\G\s+(\[?[\w\.\]\[]+)(?:\s+AS\s+\w+|\s+(?!ON\b|LEFT\b|RIGHT\b|INNER\b|FULL\b|JOIN\b)\w+)?\s+(\w+)", RegexOptions.IgnoreCase);
            foreach (Match m in Regex.Matches(sql, Literal + @"|\b(JOIN|ON)\b", RegexOptions.IgnoreCase))
            {
                if (!m.Groups[1].Success) continue;
                if (m.Groups[1].Value.ToUpper() == "ON")
                {
                    if (open.Count > 0 && open.Pop()) edits.Add(new KeyValuePair<int, string>(m.Index, ") "));
                    continue;
                }
                Match table = next.Match(sql, m.Index + m.Length);
                bool nested = table.Success && table.Groups[2].Value.ToUpper() != "ON";
                if (nested) edits.Add(new KeyValuePair<int, string>(table.Groups[1].Index, "("));
                open.Push(nested);
            }
            foreach (var edit in edits.OrderByDescending(e => e.Key))
                sql = sql.Insert(edit.Key, edit.Value);
            return sql;
        }
    }
}
