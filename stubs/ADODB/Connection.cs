// Stand-in for Microsoft's ADODB COM library (there is no COM on Mono): plain managed classes with
// only the members that the product calls, running for real over the SQL Server stand-in
// (SqlStandIn). A connection string's "Database=" names the stand-in database; Provider, Server,
// user and password are not used.
using System;
using System.Data.Common;
using SqlStandIn;

namespace ADODB
{
    public interface _Connection
    {
        int State { get; }
        void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1);
        void Close();
        Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1);
        int BeginTrans();
        void CommitTrans();
        void RollbackTrans();
    }

    public class Connection : _Connection
    {
        internal StandInConnection Db;
        internal DbTransaction Transaction;

        public string ConnectionString { get; set; } = "";

        public int State => Db == null ? (int)ObjectStateEnum.adStateClosed : (int)ObjectStateEnum.adStateOpen;

        public void Open(string ConnectionString = "", string UserID = "", string Password = "", int Options = -1)
        {
            if (!string.IsNullOrEmpty(ConnectionString)) this.ConnectionString = ConnectionString;
            var db = new StandInConnection(this.ConnectionString);
            db.Open();
            Db = db;
        }

        public void Close()
        {
            if (Db == null) return;
            Transaction?.Dispose();
            Transaction = null;
            Db.Close();
            Db = null;
        }

        internal DbCommand CreateCommand(string sql)
        {
            if (Db == null) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            DbCommand cmd = Db.CreateCommand();
            cmd.CommandText = sql;
            cmd.Transaction = Transaction;
            return cmd;
        }

        public Recordset Execute(string CommandText, out object RecordsAffected, int Options = -1)
        {
            var rs = new Recordset { ActiveConnection = this };
            RecordsAffected = rs.Run(CreateCommand(CommandText));
            return rs;
        }

        public int BeginTrans()
        {
            if (Db == null) throw new InvalidOperationException("Operation is not allowed when the object is closed.");
            Transaction = Db.BeginTransaction();
            return 1;
        }

        public void CommitTrans()
        {
            Transaction.Commit();
            Transaction = null;
        }

        public void RollbackTrans()
        {
            Transaction?.Rollback();
            Transaction = null;
        }
    }

    public class ConnectionClass : Connection
    {
    }
}
