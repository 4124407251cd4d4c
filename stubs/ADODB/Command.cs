// Stand-in for Microsoft's ADODB COM library: a command whose "?" markers take the appended
// parameters by position, across every statement of its text.
using System;
using System.Collections.Generic;
using System.Data.Common;
using System.Runtime.InteropServices;

namespace ADODB
{
    public class Command
    {
        public object ActiveConnection { get; set; }
        public CommandTypeEnum CommandType { get; set; } = CommandTypeEnum.adCmdText;
        public string CommandText { get; set; } = "";
        public Parameters Parameters { get; } = new Parameters();

        public Parameter CreateParameter(string Name = "", DataTypeEnum Type = 0, ParameterDirectionEnum Direction = ParameterDirectionEnum.adParamInput, int Size = 0, object Value = null) =>
            new Parameter { Value = Value };

        public Recordset Execute(out object RecordsAffected, [Optional] ref object Parameters, int Options = -1)
        {
            var conn = (Connection)ActiveConnection;
            DbCommand cmd = conn.CreateCommand(CommandText);
            foreach (Parameter p in this.Parameters.Items)
            {
                DbParameter dbp = cmd.CreateParameter();
                dbp.Value = p.Value ?? DBNull.Value;
                cmd.Parameters.Add(dbp);
            }
            var rs = new Recordset { ActiveConnection = conn };
            RecordsAffected = rs.Run(cmd);
            return rs;
        }
    }

    public class Parameters
    {
        internal readonly List<Parameter> Items = new List<Parameter>();
        public void Append(object Object) => Items.Add((Parameter)Object);
    }

    public class Parameter
    {
        public object Value { get; set; }
    }

    public class Stream
    {
    }
}
