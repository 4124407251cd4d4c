// Stand-in for SQL Server: a command that adjusts the T-SQL of the product's statements to SQLite
// (see TSql) and runs it on the SQLite connection behind a StandInConnection.
using System.Data;
using System.Data.Common;
using Mono.Data.Sqlite;

namespace SqlStandIn
{
    public sealed class StandInCommand : DbCommand
    {
        private readonly SqliteCommand inner = new SqliteCommand();
        private StandInConnection connection;

        public override string CommandText { get; set; } = "";
        public override int CommandTimeout { get => inner.CommandTimeout; set => inner.CommandTimeout = value; }
        /// <summary>
        /// Kept but never read, so StoredProcedure still runs CommandText as SQL, unlike
        /// SqlCommand, which calls the procedure.
        /// </summary>
        public override CommandType CommandType { get; set; } = CommandType.Text;
        public override bool DesignTimeVisible { get; set; }
        public override UpdateRowSource UpdatedRowSource { get; set; }
        protected override DbParameterCollection DbParameterCollection => inner.Parameters;
        protected override DbTransaction DbTransaction { get; set; }

        protected override DbConnection DbConnection
        {
            get => connection;
            set => connection = (StandInConnection)value;
        }

        private SqliteCommand Prepared()
        {
            inner.Connection = connection.Inner;
            inner.Transaction = DbTransaction as SqliteTransaction;
            inner.CommandText = TSql.ToSqlite(CommandText);
            return inner;
        }

        public override void Cancel() => inner.Cancel();
        public override int ExecuteNonQuery() => Prepared().ExecuteNonQuery();
        public override object ExecuteScalar() => Prepared().ExecuteScalar();
        /// <summary>
        /// Does nothing, unlike SqlCommand, which prepares the statement on the server.
        /// </summary>
        public override void Prepare() { }
        protected override DbParameter CreateDbParameter() => inner.CreateParameter();
        protected override DbDataReader ExecuteDbDataReader(CommandBehavior behavior) => Prepared().ExecuteReader(behavior);
    }

    public sealed class StandInFactory : DbProviderFactory
    {
        public static readonly StandInFactory Instance = new StandInFactory();
        public override DbConnection CreateConnection() => new StandInConnection();
        public override DbCommand CreateCommand() => new StandInCommand();
        public override DbParameter CreateParameter() => new SqliteParameter();
    }
}
