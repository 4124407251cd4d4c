using Common.Utilities;

namespace ServerManager.Utilities
{
    public static class DatabaseUtils
    {
        /// <summary>
        /// Runs sql on the AGAS database (Common's DBUtils.executeSQL) and logs it with its result: "SUCCESSFUL" or "ERROR" and the error.
        /// </summary>
        public static string executeSQL(string commandCode, string sqlCommand, string tableName, ref long Id, string option, ThreadWriteToFile threadWriteToFile)
        {
            string result = DBUtils.executeSQL(commandCode, sqlCommand, tableName, ref Id, option);
            threadWriteToFile.Enqueue(new SQLLog(commandCode + " " + result, sqlCommand));
            if (result != "SUCCESSFUL") threadWriteToFile.Enqueue(new ErrorLog(commandCode, result + " - " + sqlCommand));
            return result;
        }
    }
}
