// Stand-in for Access's OLE DB provider, so that ImportTool's EllaniaDB runs off Windows, where
// Mono's System.Data.OleDb has no provider behind it. It holds only the System.Data.OleDb members
// that EllaniaDB calls, over SQLite through Mono.Data.Sqlite, on the file that the connection
// string's Data Source names. As in OLE DB, parameters bind to the ? placeholders by position and
// their names are ignored; Access's #month/day/year# date literal becomes the SQLite text date
// 'yyyy-MM-dd'.
using System.Data.Common;
using System.Text.RegularExpressions;
using Mono.Data.Sqlite;

namespace System.Data.OleDb
{
    public sealed class OleDbConnection : IDisposable
    {
        internal readonly SqliteConnection sqlite;

        public OleDbConnection(string connectionString)
        {
            var settings = new DbConnectionStringBuilder { ConnectionString = connectionString };
            // Like Access, a missing database file is an error and is not created.
            sqlite = new SqliteConnection("Data Source=" + settings["Data Source"] + ";FailIfMissing=True");
        }

        public void Open() => sqlite.Open();

        public void Close() => sqlite.Close();

        public void Dispose() => sqlite.Dispose();
    }

    public sealed class OleDbCommand : IDisposable
    {
        static readonly Regex accessDate = new Regex(@"#(\d{1,2})/(\d{1,2})/(\d{4})#");
        readonly SqliteCommand sqlite;

        public OleDbCommand(string commandText, OleDbConnection connection)
        {
            string sql = accessDate.Replace(commandText, m =>
                string.Format("'{0}-{1:00}-{2:00}'", m.Groups[3].Value, int.Parse(m.Groups[1].Value), int.Parse(m.Groups[2].Value)));
            sqlite = new SqliteCommand(sql, connection.sqlite);
            Parameters = new OleDbParameterCollection(sqlite.Parameters);
        }

        public OleDbParameterCollection Parameters { get; }

        public int ExecuteNonQuery() => sqlite.ExecuteNonQuery();

        public OleDbDataReader ExecuteReader() => new OleDbDataReader(sqlite.ExecuteReader());

        public void Dispose() => sqlite.Dispose();
    }

    public sealed class OleDbParameterCollection
    {
        readonly SqliteParameterCollection sqlite;

        internal OleDbParameterCollection(SqliteParameterCollection parameters)
        {
            sqlite = parameters;
        }

        /// <summary>
        /// Unnamed, so that it binds to the next ? placeholder.
        /// </summary>
        public void AddWithValue(string parameterName, object value) => sqlite.Add(new SqliteParameter { Value = value });
    }

    public sealed class OleDbDataReader : IDisposable
    {
        readonly SqliteDataReader sqlite;

        internal OleDbDataReader(SqliteDataReader reader)
        {
            sqlite = reader;
        }

        public bool Read() => sqlite.Read();

        public object this[int ordinal] => sqlite[ordinal];

        public void Dispose() => sqlite.Dispose();
    }
}
