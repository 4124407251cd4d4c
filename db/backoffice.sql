-- Schema of the back-office (station) database, only the tables and columns that the jobs touch.
-- Plain SQL, run by the SQL Server stand-in on a new database. Dates are packed numbers
-- (JALBEZA.localsetting) unless named D and filled by GetDate(). Schemas MD and BOS are attached
-- databases; CHXD is the login's default schema, so its tables stand unqualified.

-- Sequences: each insert of GetDate() draws the next row id (SCOPE_IDENTITY()).
CREATE TABLE BASETAB_SEQ (D DATETIME);
CREATE TABLE TRX_SEQ (D DATETIME);
CREATE TABLE TXN_SEQ (D DATETIME);
CREATE TABLE T_Batch (D DATETIME);

-- Outbox of executed statements (databasesys.SQLExec; -2 rows are queued sync inserts).
CREATE TABLE SQLLog (I BIGINT, TB NVARCHAR(50), OP NVARCHAR(10), SQL NTEXT, D BIGINT, F INT);

CREATE TABLE MD.ErrMsgs (C NVARCHAR(100) COLLATE NOCASE PRIMARY KEY, N NVARCHAR(500));
