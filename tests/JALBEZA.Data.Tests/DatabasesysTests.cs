/*
 * Runs the databasesys statement runners against a fresh database per test, made by NewDatabase
 * with one Probe table and read back through Scalar. SQLExec is checked for drawing ids from a
 * named sequence into the [~@] placeholder and logging the rewritten statement in SQLLog. The two
 * TSQLExec overloads are checked for committing separator-joined statements all or none, and for
 * filling [=RUNNER] and [=BATCH]. Every argument goes by ref, so inputs the calls may rewrite are
 * reset between calls.
 */
using System;
using ADODB;
using JALBEZA;
using Xunit;

public class DatabasesysTests
{
    private static Connection NewDatabase()
    {
        var conn = new Connection();
        // The random database name gives each test its own sequences and SQLLog, so the ids
        // asserted below start from 1.
        conn.Open("Provider=SQLOledb;Server=localhost;Database=jalbeza_" + Guid.NewGuid().ToString("N"), "", "", -1);
        var rs = new Recordset { ActiveConnection = conn };
        rs.Open("Create Table Probe (I BIGINT, N NVARCHAR(50), B BIGINT)");
        return conn;
    }

    private static object Scalar(Connection conn, string sql)
    {
        var rs = new Recordset { ActiveConnection = conn };
        rs.Open(sql);
        object value = rs.Fields[0].Value;
        rs.Close();
        return value;
    }

    [Fact]
    public void SQLExecDrawsNewIdRunsStatementAndLogsIt()
    {
        Connection conn = NewDatabase();
        var rs = new Recordset { ActiveConnection = conn };
        string stmt = "Insert into Probe values([~@]N'O''Hara', 0)";
        bool writeLog = true;
        string seq = "TRX_SEQ", schema = "", table = "Probe", op = "I";
        long id = 0;

        databasesys.SQLExec(ref rs, ref stmt, ref writeLog, ref seq, ref schema, ref table, ref id, ref op);
        // stmt came back rewritten through ref, so the placeholder is restored; the two calls draw
        // ids 1 and 2 from TRX_SEQ, which is why id ends at 2.
        stmt = "Insert into Probe values([~@]N'O''Hara', 0)";
        databasesys.SQLExec(ref rs, ref stmt, ref writeLog, ref seq, ref schema, ref table, ref id, ref op);

        Assert.Equal(1L, Convert.ToInt64(Scalar(conn, "Select I From Probe Where I=1")));
        Assert.Equal("O'Hara", Scalar(conn, "Select N From Probe Where I=" + id));
        Assert.Equal(2L, id);
        // The logged text shows [~@] replaced by the drawn id and a comma.
        Assert.Equal("Insert into Probe values(1, N'O''Hara', 0)", Scalar(conn, "Select SQL From SQLLog Where I=1 And TB='Probe' And OP='I'"));
    }

    [Fact]
    public void TSQLExecCommitsAllStatementsOrNone()
    {
        Connection conn = NewDatabase();
        var rs = new Recordset { ActiveConnection = conn };
        bool rollback = true;
        string table = "Probe", op = "I", rollbackSql = "";
        long batch = 0;

        string good = "Insert into Probe values([~@]N'a', 0)Œ¿Insert into Probe values([~@]N'b', 0)Œ¿";
        // Both statements end with the separator; success returns an empty string and clears
        // rollback, which was set true first to show the call changes it.
        Assert.Equal("", databasesys.TSQLExec(ref conn, ref rs, ref good, ref rollback, ref table, ref batch, ref op, ref rollbackSql));
        Assert.False(rollback);

        rollback = true;
        string bad = "Insert into Probe values([~@]N'c', 0)Œ¿Insert into Missing values(1)Œ¿";
        Assert.NotEqual("", databasesys.TSQLExec(ref conn, ref rs, ref bad, ref rollback, ref table, ref batch, ref op, ref rollbackSql));
        Assert.True(rollback);

        // The failing second statement undid the first, so only 'a' and 'b' remain and SQLLog
        // holds just their two entries.
        Assert.Equal(2L, Convert.ToInt64(Scalar(conn, "Select Count(*) From Probe")));
        Assert.Equal(2L, Convert.ToInt64(Scalar(conn, "Select Count(*) From SQLLog")));
        Assert.Equal(0L, Convert.ToInt64(Scalar(conn, "Select Count(*) From Probe Where N='c'")));
    }

    [Fact]
    public void TSQLExecFillsBatchAndNextRunnerOfTheSeries()
    {
        Connection conn = NewDatabase();
        var rs = new Recordset { ActiveConnection = conn };
        // This seeded row named ORD.5 makes 6 the next runner of the TRX_ORD series.
        rs.Open("Insert into Probe values(10000000001, 'ORD.5', 0)");
        bool rollback = true;
        string table = "Probe", op = "I", rollbackSql = "", runnerSeq = "TRX_ORD";
        long batch = 0, runner = 0;
        string sql = "Insert into Probe values([~@]N'ORD.[=RUNNER]', [=BATCH])Œ¿";

        // This overload takes runner and batch after op; it returns "" on success and the error
        // text otherwise, shown as the assert message.
        string result = databasesys.TSQLExec(ref conn, ref rs, ref sql, ref rollback, ref table, ref op, ref rollbackSql, ref batch, ref runner, ref runnerSeq);
        Assert.True(result == "", result);

        Assert.Equal(6L, runner);
        Assert.Equal(1L, batch);
        Assert.Equal(1L, Convert.ToInt64(Scalar(conn, "Select B From Probe Where N='ORD.6'")));
    }
}
