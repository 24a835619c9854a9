// Stand-in for System.Data.OleDb with the Jet provider over an Access file: the classes and
// members that the programs call, handing the work on to SQLite (Mono.Data.Sqlite). The
// database file named by "Data Source=" is an SQLite file made from pdm/src/pdmDatabase.sql.
// Jet's SQL is taken as the programs write it: #...# date literals (read as Jet reads them,
// month first whatever the locale), and dates written as text into a DATETIME column (current
// culture) are stored as "yyyy-MM-dd HH:mm:ss", so that they compare and sort by time; reading a
// DATETIME column gives a DateTime.
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    public class OleDbConnection : IDisposable
    {
        internal SqliteConnection Sqlite;

        public OleDbConnection() { }
        public OleDbConnection(string connectionString) { ConnectionString = connectionString; }

        public string ConnectionString { get; set; }

        public ConnectionState State
        {
            get { return Sqlite == null ? ConnectionState.Closed : Sqlite.State; }
        }

        internal static string DataSource(string connectionString)
        {
            foreach (var part in connectionString.Split(';'))
            {
                var kv = part.Split(new[] { '=' }, 2);
                if (kv.Length == 2 && kv[0].Trim().Equals("Data Source", StringComparison.OrdinalIgnoreCase))
                    return kv[1].Trim().Replace('\\', '/');
            }
            throw new OleDbException("Data Source がありません。");
        }

        public void Open()
        {
            try
            {
                Sqlite = new SqliteConnection("Data Source=" + DataSource(ConnectionString) + ";FailIfMissing=True");
                Sqlite.Open();
            }
            catch (SqliteException e)
            {
                Sqlite = null;
                throw new OleDbException(e.Message);
            }
        }

        public void Close()
        {
            if (Sqlite != null) Sqlite.Close();
            Sqlite = null;
        }

        public void Dispose() { Close(); }
    }

    public class OleDbException : Exception
    {
        public OleDbException(string message) : base(message) { }
    }

    public class OleDbParameterCollection
    {
        internal readonly List<object> Values = new List<object>();

        /// <summary>OleDb binds by position: the name only documents the "?" it fills.</summary>
        public void AddWithValue(string name, object value) { Values.Add(value ?? DBNull.Value); }

        public int Count { get { return Values.Count; } }

        public void Clear() { Values.Clear(); }
    }

    public class OleDbCommand : IDisposable
    {
        public OleDbCommand() { Parameters = new OleDbParameterCollection(); }
        public OleDbCommand(string commandText) : this() { CommandText = commandText; }
        public OleDbCommand(string commandText, OleDbConnection connection) : this(commandText) { Connection = connection; }

        public string CommandText { get; set; }
        public OleDbConnection Connection { get; set; }
        public OleDbParameterCollection Parameters { get; private set; }

        private SqliteCommand Prepare()
        {
            if (Connection == null || Connection.Sqlite == null)
                throw new InvalidOperationException("接続が開かれていません。");
            var cmd = Connection.Sqlite.CreateCommand();
            cmd.CommandText = JetSql.Translate(CommandText, Connection.Sqlite);
            foreach (var value in Parameters.Values)
                cmd.Parameters.Add(new SqliteParameter { Value = value });
            return cmd;
        }

        private static T Run<T>(Func<T> work)
        {
            try { return work(); }
            catch (SqliteException e) { throw new OleDbException(e.Message); }
        }

        public int ExecuteNonQuery()
        {
            return Run(() => { using (var cmd = Prepare()) return cmd.ExecuteNonQuery(); });
        }

        public object ExecuteScalar()
        {
            return Run(() => { using (var cmd = Prepare()) return cmd.ExecuteScalar(); });
        }

        public OleDbDataReader ExecuteReader()
        {
            return Run(() => new OleDbDataReader(Prepare().ExecuteReader()));
        }

        public void Dispose() { }
    }

    public class OleDbDataReader : IDisposable
    {
        private readonly SqliteDataReader reader;

        internal OleDbDataReader(SqliteDataReader reader) { this.reader = reader; }

        public bool Read() { return reader.Read(); }
        public bool HasRows { get { return reader.HasRows; } }
        public int FieldCount { get { return reader.FieldCount; } }
        public bool IsClosed { get { return reader.IsClosed; } }
        public string GetName(int i) { return reader.GetName(i); }
        public int GetOrdinal(string name) { return reader.GetOrdinal(name); }
        public bool IsDBNull(int i) { return reader.IsDBNull(i); }
        public object GetValue(int i) { return reader.GetValue(i); }
        public object this[int i] { get { return GetValue(i); } }
        public object this[string name] { get { return GetValue(GetOrdinal(name)); } }
        public int GetInt32(int i) { return Convert.ToInt32(reader.GetValue(i)); }
        public string GetString(int i) { return Convert.ToString(reader.GetValue(i)); }
        public bool GetBoolean(int i) { return Convert.ToBoolean(reader.GetValue(i)); }
        public DateTime GetDateTime(int i) { return Convert.ToDateTime(reader.GetValue(i)); }
        public void Close() { reader.Close(); }
        public void Dispose() { reader.Dispose(); }
    }

    /// <summary>Jet's SQL as SQLite takes it.</summary>
    internal static class JetSql
    {
        private const string Iso = "yyyy-MM-dd HH:mm:ss";

        internal static string Translate(string sql, SqliteConnection cn)
        {
            var parts = Split(sql);
            for (var i = 0; i < parts.Count; i += 2)
                parts[i] = Regex.Replace(parts[i], "#([^#]*)#", m => "'" + Date(m.Groups[1].Value, CultureInfo.InvariantCulture) + "'");
            var insert = Regex.Match(parts[0], @"^\s*INSERT\s+INTO\s+(\w+)\s*\(([^)]*)\)\s*VALUES\s*\(", RegexOptions.IgnoreCase);
            if (insert.Success)
            {
                // Text in a DATETIME column of the VALUES list is stored as a date.
                var dates = DateColumns(cn, insert.Groups[1].Value);
                var columns = insert.Groups[2].Value.Split(',');
                var column = 0;
                for (var i = 0; i < parts.Count; i++)
                {
                    if (i % 2 == 0)
                        column += (i == 0 ? parts[0].Substring(insert.Length) : parts[i]).Split(',').Length - 1;
                    else if (column < columns.Length && dates.Contains(columns[column].Trim().ToUpperInvariant()))
                        parts[i] = "'" + Date(parts[i].Substring(1, parts[i].Length - 2).Replace("''", "'"), CultureInfo.CurrentCulture) + "'";
                }
            }
            return string.Concat(parts);
        }

        private static string Date(string text, CultureInfo culture)
        {
            return DateTime.Parse(text, culture).ToString(Iso, CultureInfo.InvariantCulture);
        }

        /// <summary>The SQL cut into text outside quotes (even places) and quoted literals (odd places).</summary>
        private static List<string> Split(string sql)
        {
            var parts = new List<string>();
            var current = new StringBuilder();
            var quoted = false;
            for (var i = 0; i < sql.Length; i++)
            {
                var c = sql[i];
                if (c == '\'' && quoted && i + 1 < sql.Length && sql[i + 1] == '\'')
                {
                    current.Append("''");
                    i++;
                    continue;
                }
                if (c == '\'' && !quoted)
                {
                    parts.Add(current.ToString());
                    current.Clear();
                    current.Append(c);
                    quoted = true;
                    continue;
                }
                current.Append(c);
                if (c == '\'' && quoted)
                {
                    parts.Add(current.ToString());
                    current.Clear();
                    quoted = false;
                }
            }
            parts.Add(current.ToString());
            return parts;
        }

        private static HashSet<string> DateColumns(SqliteConnection cn, string table)
        {
            var dates = new HashSet<string>();
            using (var cmd = cn.CreateCommand())
            {
                cmd.CommandText = "PRAGMA table_info(" + table + ")";
                using (var r = cmd.ExecuteReader())
                    while (r.Read())
                        if (Convert.ToString(r["type"]).ToUpperInvariant() == "DATETIME")
                            dates.Add(Convert.ToString(r["name"]).ToUpperInvariant());
            }
            return dates;
        }
    }
}
