using System;

namespace Common.Model
{
    #region DbConfig

    public class DbConfig
    {
        public string E_PROVIDER { get; set; }
        public string E_SERVER { get; set; }
        public string E_DBNAME { get; set; }
        public string E_USERID { get; set; }
        public string E_PWD { get; set; }
        public string A_PROVIDER { get; set; }
        public string A_SERVER { get; set; }
        public string A_DBNAME { get; set; }
        public string A_USERID { get; set; }
        public string A_PWD { get; set; }

        //Truong moi cho dropSQLLog & taskDropSQLType5
        public TaskDropSQLType5 taskDropSQLType5 { get; set; }
        public string dropSQLLog { get; set; }

        //Truong moi cho ipZaltalio
        //Lay ip tu file config
        public string zaltalioServerIP { get; set; }
        public string zaltalioServerPort { get; set; }
    }

    public class UpdatingObj
    {
        public string Version { get; set; }
        public string RootUpdateURL { get; set; }
        public string UpdateCode { get; set; }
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
