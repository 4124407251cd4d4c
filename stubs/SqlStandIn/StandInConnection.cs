// Stand-in for SQL Server (not to be had here): an ADO.NET provider over SQLite (Mono.Data.Sqlite).
// "Database=NAME" in the connection string maps to the file NAME.sqlite in the data folder named by
// the setting StandInDataFolder (App.config appSettings, else the environment variable
// STANDIN_DATA_FOLDER, else "data" beside the program). The schemas MD and BOS are attached
// databases (NAME.MD.sqlite, NAME.BOS.sqlite), so "MD.ErrMsgs" reads as written. A new database
// is created from the plain SQL files of the folder db/ (setting StandInSchemaFolder, else the
// nearest db/ folder above the program). Server, user and password are ignored.
using System;
using System.Configuration;
using System.Data;
using System.Data.Common;
using System.IO;
using Mono.Data.Sqlite;

namespace SqlStandIn
{
    public sealed class StandInConnection : DbConnection
    {
        public static readonly string[] Schemas = { "MD", "BOS" };
        private static readonly object CreateLock = new object();
        private string connectionString = "";
        internal SqliteConnection Inner;

        public StandInConnection() { }
        public StandInConnection(string connectionString) { ConnectionString = connectionString; }

        public override string ConnectionString
        {
            get => connectionString;
            set => connectionString = value ?? "";
        }

        public override string Database => ReadKey(connectionString, "Database") ?? ReadKey(connectionString, "Initial Catalog") ?? "default";
        /// <summary>
        /// Gives the data folder, not the server named in the connection string as SqlConnection
        /// does.
        /// </summary>
        public override string DataSource => DataFolder();
        /// <summary>
        /// A fixed text, not a version number as SqlConnection gives.
        /// </summary>
        public override string ServerVersion => "SQLite stand-in";
        public override ConnectionState State => Inner?.State ?? ConnectionState.Closed;

        public static string Setting(string name, string environmentName)
        {
            string value = null;
            try { value = ConfigurationManager.AppSettings[name]; } catch (ConfigurationErrorsException) { }
            if (string.IsNullOrEmpty(value)) value = Environment.GetEnvironmentVariable(environmentName);
            return string.IsNullOrEmpty(value) ? null : value;
        }

        public static string DataFolder() =>
            Setting("StandInDataFolder", "STANDIN_DATA_FOLDER") ?? Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data");

        public static string SchemaFolder()
        {
            string folder = Setting("StandInSchemaFolder", "STANDIN_SCHEMA_FOLDER");
            if (folder != null) return folder;
            for (var dir = new DirectoryInfo(AppDomain.CurrentDomain.BaseDirectory); dir != null; dir = dir.Parent)
            {
                string candidate = Path.Combine(dir.FullName, "db");
                if (Directory.Exists(candidate) && Directory.GetFiles(candidate, "*.sql").Length > 0) return candidate;
            }
            throw new DirectoryNotFoundException("No db/ schema folder found for the SQL Server stand-in");
        }

        internal static string ReadKey(string connectionString, string key)
        {
            foreach (string part in connectionString.Split(';'))
            {
                int eq = part.IndexOf('=');
                if (eq > 0 && string.Equals(part.Substring(0, eq).Trim(), key, StringComparison.OrdinalIgnoreCase))
                    return part.Substring(eq + 1).Trim();
            }
            return null;
        }

        public override void Open()
        {
            string folder = DataFolder();
            Directory.CreateDirectory(folder);
            string file = Path.Combine(folder, Database + ".sqlite");
            lock (CreateLock)
            {
                TSql.RegisterFunctions();
                bool isNew = !File.Exists(file);
                // Journal Mode is set on every open (Mono.Data.Sqlite's default, Delete, would need the file to itself).
                Inner = new SqliteConnection("Data Source=" + file + ";Version=3;DefaultTimeout=30;Journal Mode=WAL");
                Inner.Open();
                using (var cmd = Inner.CreateCommand())
                {
                    foreach (string schema in Schemas)
                    {
                        cmd.CommandText = "ATTACH DATABASE '" + Path.Combine(folder, Database + "." + schema + ".sqlite").Replace("'", "''") + "' AS " + schema;
                        cmd.ExecuteNonQuery();
                    }
                    cmd.CommandText = "PRAGMA busy_timeout = 30000";
                    cmd.ExecuteNonQuery();
                    // A database file that does not exist yet is built from the schema files,
                    // where SQL Server would fail to open it; if any schema file fails, all three
                    // files are deleted so the next open starts anew.
                    if (isNew)
                    {
                        try
                        {
                            foreach (string sqlFile in Directory.GetFiles(SchemaFolder(), "*.sql"))
                            {
                                cmd.CommandText = File.ReadAllText(sqlFile);
                                cmd.ExecuteNonQuery();
                            }
                        }
                        catch
                        {
                            Close();
                            File.Delete(file);
                            foreach (string schema in Schemas) File.Delete(Path.Combine(folder, Database + "." + schema + ".sqlite"));
                            throw;
                        }
                    }
                }
            }
        }

        public override void Close()
        {
            Inner?.Close();
            Inner = null;
        }

        /// <summary>
        /// Throws, unlike SqlConnection, which switches to the named database.
        /// </summary>
        public override void ChangeDatabase(string databaseName) =>
            throw new NotSupportedException("ChangeDatabase is not used by this product");

        /// <summary>
        /// The isolation level is ignored, unlike SqlConnection, which applies it.
        /// </summary>
        protected override DbTransaction BeginDbTransaction(IsolationLevel isolationLevel) => Inner.BeginTransaction();

        protected override DbCommand CreateDbCommand() => new StandInCommand { Connection = this };

        protected override void Dispose(bool disposing)
        {
            if (disposing) Close();
            base.Dispose(disposing);
        }
    }
}
