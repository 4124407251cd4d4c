// Stand-in for SQL Server: turns the T-SQL that the product's statements use into SQLite SQL.
// Only what the jobs' statements need: N'..' literals, TOP n, OUTPUT inserted.X of a sequence table (RETURNING rowid), '+' joining strings, ISNULL,
// SCOPE_IDENTITY() and @@IDENTITY, a UNION's ORDER BY of result columns, Left( and Right( (join words in SQLite; cast to TEXT so that, as SQL Server
// converts the text, a comparison with a number such as Left(Acct,5)=131 matches), the prefixes dbo. and CHXD. (the station login's
// default schema, so its tables are the database's own), WITH (NOLOCK), SET NOCOUNT ON (dropped), INFORMATION_SCHEMA.TABLES (the
// database's tables, in schema CHXD) and IF NOT EXISTS (…) BEGIN INSERT … VALUES (…) END (an INSERT … SELECT … WHERE NOT EXISTS); GetDate, Len, Left, Right and Charindex are
// SQLite functions registered below. String literals are never changed.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using Mono.Data.Sqlite;

namespace SqlStandIn
{
    public static class TSql
    {
        private enum Kind { Literal, Word, Number, Space, Symbol }

        private struct Token
        {
            public Kind Kind;
            public string Text;
            public Token(Kind kind, string text) { Kind = kind; Text = text; }
            public bool Is(string word) => string.Equals(Text, word, StringComparison.OrdinalIgnoreCase);
        }

        private static bool registered;

        /// <summary>Registers the T-SQL functions; SQLite binds them to connections opened after this.</summary>
        public static void RegisterFunctions()
        {
            if (registered) return;
            registered = true;
            SqliteFunction.RegisterFunction(typeof(GetDateFunction));
            SqliteFunction.RegisterFunction(typeof(LenFunction));
            SqliteFunction.RegisterFunction(typeof(LeftFunction));
            SqliteFunction.RegisterFunction(typeof(RightFunction));
            SqliteFunction.RegisterFunction(typeof(CharindexFunction));
        }

        public static string ToSqlite(string sql)
        {
            List<Token> tokens = IfNotExists(Tokenize(sql ?? ""));
            var output = new List<Token>();
            var limits = new Stack<KeyValuePair<int, string>>();
            var casts = new Stack<int>();
            string returning = null;
            int depth = 0;
            for (int i = 0; i < tokens.Count; i++)
            {
                Token t = tokens[i];
                if (t.Kind == Kind.Word && t.Is("N") && i + 1 < tokens.Count && tokens[i + 1].Kind == Kind.Literal) continue;
                if (t.Kind == Kind.Word && (t.Is("dbo") || t.Is("CHXD")) && i + 1 < tokens.Count && tokens[i + 1].Text == ".") { i++; continue; }
                if (t.Kind == Kind.Word && t.Is("SET") && Next(tokens, i, out int nocount) && tokens[nocount].Is("NOCOUNT")
                    && Next(tokens, nocount, out int on) && Next(tokens, on, out int end) && tokens[end].Text == ";") { i = end; continue; }
                if (t.Kind == Kind.Word && t.Is("INFORMATION_SCHEMA") && Next(tokens, i, out int period) && tokens[period].Text == "."
                    && Next(tokens, period, out int view) && tokens[view].Is("TABLES"))
                {
                    // Every table of the main file is listed under schema CHXD, and tables of the
                    // attached MD and BOS files are not listed, unlike SQL Server, which lists
                    // them under their own schemas.
                    output.Add(new Token(Kind.Word, "(SELECT 'CHXD' AS TABLE_SCHEMA, name AS TABLE_NAME FROM sqlite_master WHERE type = 'table')"));
                    i = view;
                    continue;
                }
                // SCOPE_IDENTITY and @@IDENTITY give the same value here, so the difference SQL
                // Server makes for rows inserted by triggers is lost.
                if (t.Kind == Kind.Word && t.Is("SCOPE_IDENTITY")) t.Text = "last_insert_rowid";
                if (t.Kind == Kind.Word && t.Is("@@IDENTITY")) t.Text = "last_insert_rowid()";
                if (t.Kind == Kind.Word && t.Is("ISNULL")) t.Text = "IFNULL";
                if (t.Kind == Kind.Word && (t.Is("Left") || t.Is("Right")) && i + 1 < tokens.Count && tokens[i + 1].Text == "(")
                {
                    t.Text = "CAST(TSql" + t.Text;
                    casts.Push(depth + 1);
                }
                if (t.Kind == Kind.Word && t.Is("WITH") && Next(tokens, i, out int open) && tokens[open].Text == "("
                    && Next(tokens, open, out int hint) && tokens[hint].Is("NOLOCK") && Next(tokens, hint, out int close) && tokens[close].Text == ")")
                {
                    i = close;
                    continue;
                }
                if (t.Kind == Kind.Word && t.Is("OUTPUT") && Next(tokens, i, out int ins) && tokens[ins].Is("inserted")
                    && Next(tokens, ins, out int dot) && tokens[dot].Text == "." && Next(tokens, dot, out int col))
                {
                    // The returned value is the new rowid under the column's name, not the
                    // column's own value as SQL Server's OUTPUT gives.
                    returning = " RETURNING rowid AS " + tokens[col].Text;
                    i = col;
                    continue;
                }
                if (t.Kind == Kind.Word && t.Is("TOP") && Next(tokens, i, out int n))
                {
                    string count = tokens[n].Text;
                    int last = n;
                    if (count == "(" && Next(tokens, n, out int inner) && Next(tokens, inner, out int shut))
                    {
                        count = tokens[inner].Text;
                        last = shut;
                    }
                    limits.Push(new KeyValuePair<int, string>(depth, count));
                    i = last;
                    continue;
                }
                // A '+' becomes '||' only beside a literal, so two string columns joined by '+'
                // are added as numbers here, unlike SQL Server, which joins them.
                if (t.Text == "+" && (Previous(output) == Kind.Literal || (Next(tokens, i, out int after) && (tokens[after].Kind == Kind.Literal
                    || (tokens[after].Is("N") && after + 1 < tokens.Count && tokens[after + 1].Kind == Kind.Literal)))))
                    t.Text = "||";
                if (t.Text == "(") depth++;
                if (t.Text == ")" || t.Text == ";")
                {
                    while (limits.Count > 0 && limits.Peek().Key == depth) output.Add(new Token(Kind.Word, " LIMIT " + limits.Pop().Value));
                    if (t.Text == ")") depth--;
                    if (t.Text == ";" && returning != null) { output.Add(new Token(Kind.Word, returning)); returning = null; }
                }
                output.Add(t);
                if (t.Text == ")" && casts.Count > 0 && casts.Peek() == depth + 1)
                {
                    casts.Pop();
                    output.Add(new Token(Kind.Word, " AS TEXT)"));
                }
            }
            while (limits.Count > 0) output.Add(new Token(Kind.Word, " LIMIT " + limits.Pop().Value));
            if (returning != null) output.Add(new Token(Kind.Word, returning));
            OrderCompound(output);
            var sb = new StringBuilder();
            foreach (Token t in output) sb.Append(t.Text);
            return sb.ToString();
        }

        /// <summary>
        /// SQL Server's ORDER BY of a compound SELECT (UNION) may name the result columns, which SQLite
        /// matches only by alias: the compound becomes a subquery that is ordered.
        /// </summary>
        private static void OrderCompound(List<Token> output)
        {
            int depth = 0, select = -1, union = -1, order = -1;
            for (int i = 0; i < output.Count; i++)
            {
                Token t = output[i];
                if (t.Text == "(") depth++;
                else if (t.Text == ")") depth--;
                else if (depth == 0 && t.Kind == Kind.Word)
                {
                    if (t.Is("SELECT") && select < 0) select = i;
                    else if (t.Is("UNION")) union = i;
                    else if (t.Is("ORDER") && union > 0) order = i;
                }
            }
            if (select < 0 || union < select || order < union) return;
            output.Insert(order, new Token(Kind.Symbol, ") "));
            output.Insert(select, new Token(Kind.Word, "SELECT * FROM ("));
        }

        /// <summary>
        /// "IF NOT EXISTS (query) BEGIN INSERT INTO t (cols) VALUES (values) END" becomes
        /// "INSERT INTO t (cols) SELECT values WHERE NOT EXISTS (query);".
        /// </summary>
        private static List<Token> IfNotExists(List<Token> tokens)
        {
            var output = new List<Token>();
            for (int i = 0; i < tokens.Count; i++)
            {
                if (!(tokens[i].Is("IF") && Next(tokens, i, out int not) && tokens[not].Is("NOT") && Next(tokens, not, out int exists)
                      && tokens[exists].Is("EXISTS") && Next(tokens, exists, out int open) && tokens[open].Text == "("))
                {
                    output.Add(tokens[i]);
                    continue;
                }
                int close = Closing(tokens, open);
                Next(tokens, close, out int begin);
                int values = begin + 1;
                while (!tokens[values].Is("VALUES")) values++;
                Next(tokens, values, out int start);
                int stop = Closing(tokens, start);
                int end = stop + 1;
                while (!tokens[end].Is("END")) end++;
                output.AddRange(tokens.GetRange(begin + 1, values - begin - 1));
                output.Add(new Token(Kind.Word, "SELECT "));
                output.AddRange(tokens.GetRange(start + 1, stop - start - 1));
                output.Add(new Token(Kind.Word, " WHERE NOT EXISTS "));
                output.AddRange(tokens.GetRange(open, close - open + 1));
                output.Add(new Token(Kind.Symbol, ";"));
                i = end;
            }
            return output;
        }

        private static int Closing(List<Token> tokens, int open)
        {
            int depth = 0;
            for (int i = open; ; i++)
            {
                if (tokens[i].Text == "(") depth++;
                else if (tokens[i].Text == ")" && --depth == 0) return i;
            }
        }

        private static bool Next(List<Token> tokens, int i, out int next)
        {
            for (next = i + 1; next < tokens.Count; next++)
                if (tokens[next].Kind != Kind.Space) return true;
            return false;
        }

        private static Kind Previous(List<Token> output)
        {
            for (int i = output.Count - 1; i >= 0; i--)
                if (output[i].Kind != Kind.Space) return output[i].Kind;
            return Kind.Space;
        }

        private static List<Token> Tokenize(string sql)
        {
            var tokens = new List<Token>();
            int i = 0;
            while (i < sql.Length)
            {
                char c = sql[i];
                int start = i;
                Kind kind;
                if (c == '\'')
                {
                    i++;
                    while (i < sql.Length)
                    {
                        if (sql[i] == '\'' && i + 1 < sql.Length && sql[i + 1] == '\'') i += 2;
                        else if (sql[i] == '\'') { i++; break; }
                        else i++;
                    }
                    kind = Kind.Literal;
                }
                else if (c == '[')
                {
                    while (i < sql.Length && sql[i] != ']') i++;
                    i++;
                    kind = Kind.Word;
                }
                else if (char.IsLetter(c) || c == '_' || c == '@' || c == '#')
                {
                    while (i < sql.Length && (char.IsLetterOrDigit(sql[i]) || sql[i] == '_' || sql[i] == '@' || sql[i] == '#' || sql[i] == '$')) i++;
                    kind = Kind.Word;
                }
                else if (char.IsDigit(c))
                {
                    while (i < sql.Length && (char.IsDigit(sql[i]) || sql[i] == '.')) i++;
                    kind = Kind.Number;
                }
                else if (char.IsWhiteSpace(c))
                {
                    while (i < sql.Length && char.IsWhiteSpace(sql[i])) i++;
                    kind = Kind.Space;
                }
                else
                {
                    i++;
                    kind = Kind.Symbol;
                }
                tokens.Add(new Token(kind, sql.Substring(start, Math.Min(i, sql.Length) - start)));
            }
            return tokens;
        }

        private static string Text(object value) => value == null || value is DBNull ? null : Convert.ToString(value, CultureInfo.InvariantCulture);

        [SqliteFunction(Name = "GetDate", Arguments = 0, FuncType = FunctionType.Scalar)]
        private sealed class GetDateFunction : SqliteFunction
        {
            /// <summary>
            /// Returns text, not a datetime as SQL Server's GETDATE does.
            /// </summary>
            public override object Invoke(object[] args) => DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture);
        }

        [SqliteFunction(Name = "Len", Arguments = 1, FuncType = FunctionType.Scalar)]
        private sealed class LenFunction : SqliteFunction
        {
            public override object Invoke(object[] args) => Text(args[0])?.TrimEnd(' ').Length;
        }

        [SqliteFunction(Name = "TSqlLeft", Arguments = 2, FuncType = FunctionType.Scalar)]
        private sealed class LeftFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                string s = Text(args[0]);
                if (s == null || args[1] is DBNull) return null;
                // A negative length gives an empty string here, where SQL Server's LEFT raises an
                // error.
                int n = Math.Max(0, Convert.ToInt32(args[1]));
                return n >= s.Length ? s : s.Substring(0, n);
            }
        }

        [SqliteFunction(Name = "TSqlRight", Arguments = 2, FuncType = FunctionType.Scalar)]
        private sealed class RightFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                string s = Text(args[0]);
                if (s == null || args[1] is DBNull) return null;
                // As in TSqlLeft, a negative length gives an empty string, where SQL Server's
                // RIGHT raises an error.
                int n = Math.Max(0, Convert.ToInt32(args[1]));
                return n >= s.Length ? s : s.Substring(s.Length - n);
            }
        }

        /// <summary>
        /// Takes no start position, unlike SQL Server's CHARINDEX, which allows a third argument.
        /// </summary>
        [SqliteFunction(Name = "Charindex", Arguments = 2, FuncType = FunctionType.Scalar)]
        private sealed class CharindexFunction : SqliteFunction
        {
            public override object Invoke(object[] args)
            {
                string find = Text(args[0]), within = Text(args[1]);
                if (find == null || within == null) return null;
                // Always ignores case, where SQL Server follows the collation of the input.
                return within.IndexOf(find, StringComparison.OrdinalIgnoreCase) + 1;
            }
        }
    }
}
