// Stand-in for Microsoft's ADODB COM library: a recordset that runs a statement on the SQL Server
// stand-in and holds the rows it returns in memory. A statement that returns no rows leaves the
// recordset closed (State 0), as ADO does.
using System;
using System.Collections.Generic;
using System.Data.Common;

namespace ADODB
{
    public class Recordset
    {
        internal readonly List<object[]> Rows = new List<object[]>();
        internal string[] Names = new string[0];
        internal int Position;
        private int state;

        public Recordset()
        {
            Fields = new Fields(this);
        }

        public object ActiveConnection { get; set; }
        public int CacheSize { get; set; }
        public int MaxRecords { get; set; }
        public int State => state;
        public Fields Fields { get; }
        public bool EOF => Position >= Rows.Count;

        public Field this[object index] => Fields[index];

        public void Open(object Source = null, object ActiveConnection = null, CursorTypeEnum CursorType = CursorTypeEnum.adOpenUnspecified,
            LockTypeEnum LockType = LockTypeEnum.adLockUnspecified, int Options = -1)
        {
            if (state != (int)ObjectStateEnum.adStateClosed) throw new InvalidOperationException("Operation is not allowed when the object is open.");
            var conn = (ActiveConnection as Connection) ?? (this.ActiveConnection as Connection);
            if (conn == null) throw new InvalidOperationException("The connection cannot be used to perform this operation.");
            if (ActiveConnection is Connection) this.ActiveConnection = conn;
            Run(conn.CreateCommand(Convert.ToString(Source)));
        }

        internal int Run(DbCommand cmd)
        {
            Rows.Clear();
            Position = 0;
            int affected;
            using (cmd)
            using (DbDataReader reader = cmd.ExecuteReader())
            {
                do
                {
                    if (reader.FieldCount == 0) continue;
                    Names = new string[reader.FieldCount];
                    for (int i = 0; i < Names.Length; i++) Names[i] = reader.GetName(i);
                    while (reader.Read() && (MaxRecords <= 0 || Rows.Count < MaxRecords))
                    {
                        var row = new object[reader.FieldCount];
                        reader.GetValues(row);
                        Rows.Add(row);
                    }
                    state = (int)ObjectStateEnum.adStateOpen;
                    break;
                } while (reader.NextResult());
                affected = reader.RecordsAffected;
            }
            return affected;
        }

        public void MoveNext()
        {
            if (EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
            Position++;
        }

        /// <summary>The rows from the current one on, as [field, row]; the recordset is at EOF after.</summary>
        public object GetRows()
        {
            var result = new object[Names.Length, Rows.Count - Position];
            for (int r = 0; Position < Rows.Count; r++, Position++)
                for (int f = 0; f < Names.Length; f++)
                    result[f, r] = Rows[Position][f];
            return result;
        }

        public void Close()
        {
            state = (int)ObjectStateEnum.adStateClosed;
            Rows.Clear();
            Names = new string[0];
            Position = 0;
        }
    }

    public class RecordsetClass : Recordset
    {
    }

    public class Fields
    {
        private readonly Recordset rs;

        internal Fields(Recordset rs) { this.rs = rs; }

        public int Count => rs.Names.Length;

        public Field this[object Index]
        {
            get
            {
                if (Index is string name)
                {
                    int i = Array.FindIndex(rs.Names, n => string.Equals(n, name, StringComparison.OrdinalIgnoreCase));
                    if (i < 0) throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " + name);
                    return new Field(rs, i);
                }
                int ordinal = Convert.ToInt32(Index);
                if (ordinal < 0 || ordinal >= rs.Names.Length) throw new IndexOutOfRangeException("Item cannot be found in the collection corresponding to the requested name or ordinal: " + ordinal);
                return new Field(rs, ordinal);
            }
        }
    }

    public class Field
    {
        private readonly Recordset rs;
        private readonly int ordinal;

        internal Field(Recordset rs, int ordinal)
        {
            this.rs = rs;
            this.ordinal = ordinal;
        }

        public string Name => rs.Names[ordinal];

        public object Value
        {
            get
            {
                if (rs.EOF) throw new InvalidOperationException("Either BOF or EOF is True, or the current record has been deleted.");
                return rs.Rows[rs.Position][ordinal] ?? DBNull.Value;
            }
        }

        public override string ToString() => Convert.ToString(Value);
    }
}
