// Stand-in for System.Data.OleDb (not implemented by Mono): an OLE DB connection string is read
// for its server, database and login, and each command's SQL is handed as given to PostgreSQL
// through Npgsql. The part that uses it compiles against this assembly instead of the framework's
// System.Data, so ConnectionState is declared here with the framework's values.
using System.Collections.Generic;
using Npgsql;

namespace System.Data
{
    [Flags]
    public enum ConnectionState
    {
        Closed = 0,
        Open = 1,
        Connecting = 2,
        Executing = 4,
        Fetching = 8,
        Broken = 16,
    }
}

namespace System.Data.OleDb
{
    public class OleDbConnection : IDisposable
    {
        // OLE DB keywords and the Npgsql keywords they stand for; others (Provider, Persist
        // Security Info, ...) mean nothing to PostgreSQL and are left out.
        static readonly Dictionary<string, string> Keywords = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase)
        {
            { "Data Source", "Host" }, { "Server", "Host" }, { "Host", "Host" }, { "Address", "Host" },
            { "Port", "Port" },
            { "Initial Catalog", "Database" }, { "Database", "Database" },
            { "User ID", "Username" }, { "UID", "Username" }, { "User", "Username" }, { "User Name", "Username" }, { "Username", "Username" },
            { "Password", "Password" }, { "PWD", "Password" },
            { "Connect Timeout", "Timeout" }, { "Timeout", "Timeout" },
        };

        internal NpgsqlConnection Connection;

        public OleDbConnection() : this("") { }

        public OleDbConnection(string connectionString)
        {
            ConnectionString = connectionString;
        }

        public string ConnectionString { get; set; }

        public ConnectionState State
        {
            get { return Connection != null && (int)Connection.State == (int)ConnectionState.Open ? ConnectionState.Open : ConnectionState.Closed; }
        }

        /// <summary>The Npgsql connection string for an OLE DB one ("Data Source=host[:port]" or
        /// "host,port"; Initial Catalog; User ID; Password).</summary>
        public static string ToNpgsql(string oleDbConnectionString)
        {
            var npgsql = new NpgsqlConnectionStringBuilder();
            foreach (string part in (oleDbConnectionString ?? "").Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq < 0) continue;
                string key = part.Substring(0, eq).Trim(), value = part.Substring(eq + 1).Trim().Trim('"', '\'');
                string name;
                if (!Keywords.TryGetValue(key, out name)) continue;
                if (name == "Host")
                {
                    int sep = value.LastIndexOfAny(new[] { ':', ',' });
                    if (sep > 0 && int.TryParse(value.Substring(sep + 1), out int port))
                    {
                        npgsql.Port = port;
                        value = value.Substring(0, sep);
                    }
                }
                npgsql[name] = value;
            }
            return npgsql.ConnectionString;
        }

        public void Open()
        {
            if (State == ConnectionState.Open) throw new InvalidOperationException("The connection is already open.");
            Connection = new NpgsqlConnection(ToNpgsql(ConnectionString));
            Connection.Open();
        }

        public void Close()
        {
            if (Connection != null) Connection.Close();
        }

        public void Dispose()
        {
            if (Connection != null) Connection.Dispose();
            Connection = null;
        }
    }

    public class OleDbCommand : IDisposable
    {
        public OleDbCommand() { }

        public OleDbCommand(string cmdText) { CommandText = cmdText; }

        public OleDbCommand(string cmdText, OleDbConnection connection)
        {
            CommandText = cmdText;
            Connection = connection;
        }

        public string CommandText { get; set; }
        public OleDbConnection Connection { get; set; }
        /// <summary>Seconds to wait; 0 waits without limit.</summary>
        public int CommandTimeout { get; set; } = 30;

        NpgsqlCommand Command()
        {
            if (Connection == null || Connection.State != ConnectionState.Open)
                throw new InvalidOperationException("ExecuteNonQuery requires an open and available Connection.");
            return new NpgsqlCommand(CommandText, Connection.Connection) { CommandTimeout = CommandTimeout };
        }

        public int ExecuteNonQuery()
        {
            using (var cmd = Command()) return cmd.ExecuteNonQuery();
        }

        /// <summary>The first column of the first row, or null when there is no row.</summary>
        public object ExecuteScalar()
        {
            using (var cmd = Command()) return cmd.ExecuteScalar();
        }

        public void Dispose() { }
    }
}
