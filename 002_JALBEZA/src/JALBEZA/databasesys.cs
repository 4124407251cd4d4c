/*
 * Builds SQL Server query text from fragments and runs statements through ADO recordsets on the
 * caller's connection. SQLExec is the core: it can draw a fresh identity from a sequence table
 * into the statement and can write a log row after the statement. SQLExecCommit and both TSQLExec
 * overloads wrap SQLExec in a BeginTrans/CommitTrans pair, roll back on any exception and return
 * the exception text, or an empty string on success. The remaining helpers return expression or
 * query strings that other code assembles into statements.
 */
using System;
using System.Web;
using ADODB;
using Microsoft.VisualBasic;
using Microsoft.VisualBasic.CompilerServices;

namespace JALBEZA
{
    public static class databasesys
    {
        private const long c_SERVERRANGE = 10000000000L;
        public const string SQLLen = "Len";
        public const string SQLSubStr = "SubString";
        public static string gLASTSYNCHEXEC;
        public static int gSYNCHLOCK;
        public const string SQLCharConcat = " + ";
        public const string SQLC_Concat_N = "Cast(C As varchar(32)) + ' - ' + N";

        /// <summary>
        /// Missing and unspecified arguments leave the connection, cursor, lock and command type to
        /// what the recordset and provider already have.
        /// </summary>
        private static void OpenRecordset(Recordset rs, string source)
        {
            rs.Open(source, Type.Missing, CursorTypeEnum.adOpenUnspecified, LockTypeEnum.adLockUnspecified, (int)CommandTypeEnum.adCmdUnspecified);
        }

        /// <summary>
        /// Returns true only when |ID| lies strictly between 10000000 × pos and 10000000 × (pos +
        /// 1), where pos is the numeric session value U_POSNAME; for example, pos 3 accepts
        /// 30000001 to 39999999. A missing or non-numeric value returns false. The checked
        /// arithmetic throws on overflow.
        /// </summary>
        public static bool CheckIDRange(ref long ID)
        {
            long posNumber;
            object posName = HttpContext.Current.Session["U_POSNAME"];
            if (Information.IsNumeric(posName))
            {
                posNumber = Conversions.ToLong(posName);
            }
            else
            {
                return false;
            }
            long absoluteId = Math.Abs(ID);
            if (checked(absoluteId <= 10000000L * posNumber || absoluteId >= 10000000L * (posNumber + 1L)))
            {
                return false;
            }
            return true;
        }

        public static string ParseCharConcat(ref string Qry)
        {
            // Turns each UNI@' marker into N', so that literal becomes a Unicode string literal.
            return Strings.Replace(Qry, "UNI@'", "N'");
        }

        /// <summary>
        /// Rewrites each %col% pair as Charindex(N'[=]', col)&gt;0 and stores the result back into
        /// qry; for example, "%Name% and" becomes "Charindex(N'[=]', Name)&gt;0 and".
        /// </summary>
        public static string ParseCharIndex(ref string qry)
        {
            string column;
            int start = Strings.InStr(qry, "%");
            while (start > 0)
            {
                // A % followed by a space does not open a pair, so the search resumes further
                // along.
                if (Strings.Mid(qry, start + 1, 1) == " ")
                {
                    start = Strings.InStr(start + 3, qry, "%");
                }
                else
                {
                    int end = Strings.InStr(start + 1, qry, "%");
                    // If there is no closing % or it is more than 40 characters away, the text is
                    // returned with only the rewrites made so far.
                    if (end == 0 || end - start > 40)
                    {
                        return qry;
                    }
                    column = Strings.Mid(qry, start + 1, end - start - 1);
                    qry = Strings.Replace(qry, "%" + column + "%", "Charindex(N'[=]', " + column + ")>0");
                    start = Strings.InStr(end + 2, qry, "%");
                }
            }
            return qry;
        }

        public static string SQLModulo(ref string dividend, ref string divisor)
        {
            // The parentheses keep the modulo together when the result is embedded in a larger
            // expression.
            return "(" + dividend + " % " + divisor + ")";
        }

        public static string SQLFUCKORANULL(ref string expr1, ref string expr2)
        {
            // Joins two expressions with a dot unless expr1 is null; with S and T the result is T
            // when S is null and S.T otherwise.
            return "Case When " + expr1 + " Is Null Then '' Else " + expr1 + " + '.' End + " + expr2;
        }

        /// <summary>
        /// The first element is the text. The remaining elements are find strings followed by their
        /// replacements in equal halves, and matching ignores case. For the 7-element call in
        /// SQLExec, half is 3, so "drop" pairs with "dr~op".
        /// </summary>
        private static string ReplaceM1(params string[] @params)
        {
            short half = checked((short)Math.Round((@params.Length - 1) / 2d));
            for (int i = 1; i <= half; i++)
            {
                if (Strings.InStr(1, @params[0], @params[i], CompareMethod.Text) > 0)
                {
                    @params[0] = Strings.Replace(@params[0], @params[i], @params[i + half], 1, -1, CompareMethod.Text);
                }
            }
            return @params[0];
        }

        /// <summary>
        /// Does not manage transactions itself and relies on the caller's connection state.
        /// </summary>
        public static void SQLExec(ref Recordset RS, ref string stmt, ref bool writeLog, ref string seqName, ref string SchemaName, ref string dbtab, ref long IDRet, ref string Op)
        {
            // The substituted name is also written back to the caller through ref.
            if (Strings.Left(seqName, 4) == "BOS.")
            {
                seqName = "Basetab_Seq";
            }
            // Only the first [~@] is replaced, with the new identity followed by a comma and a
            // space. IDRet is then also the ID that goes into the log row.
            if (Strings.InStr(stmt, "[~@]") > 0)
            {
                OpenRecordset(RS, "Insert into " + seqName + " values(GetDate())");
                OpenRecordset(RS, "Select @@IDENTITY");
                IDRet = Conversions.ToLong(RS.Fields[0].Value);
                RS.Close();
                stmt = Strings.Replace(stmt, "[~@]", Conversions.ToString(IDRet) + ", ", 1, 1);
            }
            OpenRecordset(RS, stmt);
            // Logging is skipped whenever a schema name is given. Without the placeholder, the log
            // records whatever IDRet the caller passed in.
            if (writeLog && string.IsNullOrEmpty(SchemaName))
            {
                // Keywords are masked in the logged copy only; the executed stmt is unchanged.
                string loggedStmt = ReplaceM1(stmt, "drop", "alter", "create", "dr~op", "al~ter", "cr~eate");
                string logSql = "Insert into SQLLog Values("
                    + Conversions.ToString(IDRet) + ", '"
                    + Strings.Replace(dbtab, "'", "''") + "', '"
                    + Strings.Replace(Op, "'", "''") + "', "
                    + SQLCharConvert(ref loggedStmt) + ", "
                    + Conversions.ToString(localsetting.SQLgetDate()) + ", 0)";
                OpenRecordset(RS, logSql);
            }
        }

        public static string SQLExecCommit(ref Connection Conn, ref Recordset RS, ref string stmt, ref bool writeLog, ref string seqName, ref string SchemaName, ref string dbtab, ref long IDRet, ref string Op)
        {
            string result;
            try
            {
                Conn.BeginTrans();
                SQLExec(ref RS, ref stmt, ref writeLog, ref seqName, ref SchemaName, ref dbtab, ref IDRet, ref Op);
                Conn.CommitTrans();
                result = "";
            }
            catch (Exception ex)
            {
                // The rollback happens inside the catch, so the exception is turned into the
                // returned text instead of propagating.
                Conn.RollbackTrans();
                result = ex.ToString();
            }
            return result;
        }

        public static string TSQLExec(ref Connection Conn, ref Recordset RS, ref string SQL, ref bool needSequenceRollback, ref string TrTab, ref long BatchIn, ref string Op, ref string rollBackSQL)
        {
            // Only pieces that are followed by the delimiter run, because the loop stops before
            // the last element. Empty pieces are skipped.
            string[] statements = Strings.Split(SQL, "Œ¿");
            string result;
            try
            {
                Conn.BeginTrans();
                for (int i = 0; i < statements.Length - 1; i++)
                {
                    if (!string.IsNullOrEmpty(statements[i]))
                    {
                        bool writeLog = true;
                        string seqName = "TRX_SEQ";
                        string schemaName = "";
                        // BatchIn is passed as IDRet, so a [~@] statement overwrites the caller's
                        // BatchIn with the new identity.
                        SQLExec(ref RS, ref statements[i], ref writeLog, ref seqName, ref schemaName, ref TrTab, ref BatchIn, ref Op);
                    }
                }
                Conn.CommitTrans();
                // needSequenceRollback is cleared only after a successful commit and is left as it
                // was on failure.
                needSequenceRollback = false;
                result = "";
            }
            catch (Exception ex)
            {
                Conn.RollbackTrans();
                result = ex.ToString();
            }
            return result;
        }

        public static string TSQLExec(ref Connection Conn, ref Recordset RS, ref string SQL, ref bool needSequenceRollback, ref string TrTab, ref string Op, ref string rollBackSQL, ref long batchInOut, ref long runner, ref string runnerSeq)
        {
            string result;
            try
            {
                Conn.BeginTrans();
                // A zero batch draws a new identity from T_Batch inside the same transaction and
                // returns it to the caller.
                if (batchInOut == 0L)
                {
                    OpenRecordset(RS, "Insert into T_Batch values(GetDate())");
                    OpenRecordset(RS, "Select @@IDENTITY");
                    batchInOut = Conversions.ToLong(RS.Fields[0].Value);
                    RS.Close();
                }
                if (runner == 0L)
                {
                    if (!string.IsNullOrEmpty(runnerSeq))
                    {
                        // The prefix is the text after the last underscore plus a dot; for
                        // example, "ABC_XY" gives "XY.".
                        string prefix = Strings.Right(runnerSeq, Strings.Len(runnerSeq) - Strings.InStrRev(runnerSeq, "_")) + ".";
                        string condition = "And I>" + Conversions.ToString(c_SERVERRANGE);
                        OpenRecordset(RS, SQLMaxColumnDecimal(TrTab, "N", prefix, ref condition));
                        if (!RS.EOF && !Information.IsDBNull(RS.Fields[0].Value))
                        {
                            runner = checked(Conversions.ToLong(RS.Fields[0].Value) + 1L);
                        }
                        else
                        {
                            runner = 1L;
                        }
                        RS.Close();
                    }
                    else
                    {
                        // Without a runner sequence, the runner shares the batch number.
                        runner = batchInOut;
                    }
                }
                // Both placeholders are replaced throughout the whole SQL before splitting, so
                // every statement sees the same batch and runner values.
                SQL = Strings.Replace(SQL, "[=BATCH]", Conversions.ToString(batchInOut));
                SQL = Strings.Replace(SQL, "[=RUNNER]", Conversions.ToString(runner));
                string[] statements = Strings.Split(SQL, "Œ¿");
                for (int i = 0; i < statements.Length - 1; i++)
                {
                    if (!string.IsNullOrEmpty(statements[i]))
                    {
                        bool writeLog = true;
                        string seqName = "TRX_SEQ";
                        string schemaName = "";
                        // Each statement starts its log ID at -1 unless a [~@] placeholder assigns
                        // one.
                        long idRet = -1L;
                        SQLExec(ref RS, ref statements[i], ref writeLog, ref seqName, ref schemaName, ref TrTab, ref idRet, ref Op);
                    }
                }
                Conn.CommitTrans();
                needSequenceRollback = false;
                result = "";
            }
            catch (Exception ex)
            {
                Conn.RollbackTrans();
                result = ex.ToString();
            }
            return result;
        }

        public static string SQLLeft(string Col, int n)
        {
            return "Left(" + Col + ", " + Conversions.ToString(n) + ")";
        }

        public static string SQLLeftSTR(string Col, string str)
        {
            // Compares against as many leading characters as the literal has, with quotes doubled
            // so the literal stays valid SQL.
            return "Left(" + Col + ", Len('" + Strings.Replace(str, "'", "''") + "'))";
        }

        public static string SQLRight(string Col, int n)
        {
            return "Right(" + Col + ", " + Conversions.ToString(n) + ")";
        }

        public static string SQLInStr(string searchCol, string searchText)
        {
            return "Charindex(N'" + Strings.Replace(searchText, "'", "''") + "', " + searchCol + ")>0";
        }

        /// <summary>
        /// With col N and prefix "XY.", the query casts Right(N, Len(N) - 3) to BigInt for rows
        /// where Left(N, 3)='XY.'. Cond2 is appended after a space, so it should begin with a
        /// connective such as And.
        /// </summary>
        public static string SQLMaxColumn(string dbtab, string col, string sprefix, ref string Cond2)
        {
            string prefixLength = Conversions.ToString(Strings.Len(sprefix));
            return "Select Max(Cast(Right(" + col + ", Len(" + col + ") - " + prefixLength + ") As BigInt)) From " + dbtab
                + " Where Left(" + col + ", " + prefixLength + ")='" + Strings.Replace(sprefix, "'", "''") + "' " + Cond2;
        }

        /// <summary>
        /// Same as SQLMaxColumn, but casts to Decimal(18,2).
        /// </summary>
        public static string SQLMaxColumnDecimal(string dbtab, string col, string sprefix, ref string Cond2)
        {
            string prefixLength = Conversions.ToString(Strings.Len(sprefix));
            return "Select Max(Cast(Right(" + col + ", Len(" + col + ") - " + prefixLength + ") As Decimal(18,2))) From " + dbtab
                + " Where Left(" + col + ", " + prefixLength + ")='" + Strings.Replace(sprefix, "'", "''") + "' " + Cond2;
        }

        public static string SQLCharConvert(ref string s)
        {
            // Each quote is spliced in as char(39); for example, O'Neil becomes
            // N'O'+char(39)+N'Neil'.
            return "N'" + Strings.Replace(s, "'", "'+char(39)+N'") + "'";
        }

        public static string GetSQLCols(ref string dbtab)
        {
            // Returns at most one row, so a caller can read the table's columns without loading
            // its data.
            return "Select Top 1 * From " + dbtab;
        }

        public static string SQLTOP(ref string sql)
        {
            // Returns the query text unchanged.
            return sql;
        }

        public static string SQLDataType(ref string dt)
        {
            // Returns the type name unchanged.
            return dt;
        }
    }
}
