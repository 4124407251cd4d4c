/*
 * Adds drop-SQL settings to the shared DbConfig type: a nested TaskDropSQLType5 with start and end
 * times and history flags, plus a dropSQLLog string, both filled when DbConfig JSON is
 * deserialized.
 */
using System;

namespace Common.Model
{
    #region DbConfig

    public partial class DbConfig
    {
        //Truong moi cho dropSQLLog & taskDropSQLType5
        public TaskDropSQLType5 taskDropSQLType5 { get; set; }
        public string dropSQLLog { get; set; }
    }

    public class TaskDropSQLType5
    {
        public bool isStartDrop { get; set; }
        public string startDropTime { get; set; }
        public string endDropTime { get; set; }
        public bool isDropHistory { get; set; }
        public DateTime historyDateTime { get; set; }
    }

    #endregion
}
