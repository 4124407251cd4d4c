/*
 * Writes plain-text logs into a Logs folder under the program directory, with one current file per
 * log type, and writes one event row to the database. WriteToFile rolls the current file to a
 * dated, numbered name when the day changes or the file reaches 5242880 bytes, and prunes old
 * files per type. The Write*Log wrappers format a timestamped line and choose the type name and
 * how many files to keep.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;

namespace Common.Utilities
{
    public class WriteLog
    {
        public static bool WriteToFile(String fileType, String Message, int maxLogfile)
        {
            string folderPath = AppDomain.CurrentDomain.BaseDirectory + "\\Logs\\";
            string filePath = folderPath + fileType + ".log";
            if (!Directory.Exists(folderPath))
            {
                Directory.CreateDirectory(folderPath);
            }

            // Returns false only when a write in this branch or the next one fails; problems with
            // the size rotation below are printed and ignored.
            if (!File.Exists(filePath))
            {
                try
                {
                    using (StreamWriter sw = File.CreateText(filePath))
                    {
                        sw.WriteLine(Message);
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Function 'WriteToFile'" + ex.StackTrace);
                    return false;
                }
            }
            else
            {
                try
                {
                    DateTime lastWriteTime = File.GetLastWriteTime(filePath);
                    // Compares the calendar day of the last write with today; a file last written
                    // on an earlier day is rolled before the new line is written.
                    if (lastWriteTime.ToString("ddMMyyyy") == DateTime.Now.ToString("ddMMyyyy"))
                    {
                        using (StreamWriter sw = File.AppendText(filePath))
                        {
                            sw.WriteLine(Message);
                            sw.Close();
                        }
                    }
                    else
                    {
                        string[] fileList = Directory.GetFiles(folderPath);
                        // Counts files whose path contains type + date and adds 1, so with
                        // ErrorLog<date>_1.log and _2.log present, the next name ends in _3.
                        int i = fileList.Count(file => file.Contains(fileType + lastWriteTime.ToString("yyyyMMdd"))) + 1;
                        File.Move(filePath, folderPath + fileType + lastWriteTime.ToString("yyyyMMdd") + "_" + i.ToString() + ".log");

                        using (StreamWriter sw = File.CreateText(filePath))
                        {
                            sw.WriteLine(Message);
                        }
                        try
                        {
                            DirectoryInfo directoryInfo = new DirectoryInfo(folderPath);
                            // The pattern matches the current type.log as well as its rolled
                            // copies, so the live file counts toward maxLogfile. The newest are
                            // kept: with maxLogfile 20 and 23 matches, indexes 20 to 22 are
                            // deleted.
                            List<FileInfo> listFileInfo = directoryInfo.GetFiles(fileType + "*").Where(x => Regex.IsMatch(x.Name, "^" + Regex.Escape(fileType) + @"(\d{8}_\d+)?\.log$", RegexOptions.IgnoreCase)).OrderByDescending(x => x.LastWriteTime).ToList();
                            if (listFileInfo.Count > maxLogfile)
                            {
                                for (int j = maxLogfile; j < listFileInfo.Count; j++)
                                {
                                    listFileInfo[j].Delete();
                                }
                            }
                        }
                        catch
                        {

                        }
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine("Function 'WriteToFile'" + ex.StackTrace);
                    return false;
                }
            }
            try
            {
                // Checked after the write: a file at or over the limit is renamed with today's
                // date, and the next call creates a fresh type.log.
                var size = File.ReadAllBytes(filePath).Length;
                if (size >= 5242880)
                {
                    DateTime lastWriteTime = DateTime.Now;
                    string[] fileList = Directory.GetFiles(folderPath);
                    int i = fileList.Count(file => file.Contains(fileType + lastWriteTime.ToString("yyyyMMdd"))) + 1;
                    File.Move(filePath, folderPath + fileType + lastWriteTime.ToString("yyyyMMdd") + "_" + i.ToString() + ".log");

                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message + "|" + ex.StackTrace);
            }

            return true;
        }
        public static string WriteToDatabase(String eventCode, String eventName, String eventDescription, String eventGroupCode,
            long refID, String refNo, int eventState)
        {
            // The statement is built by concatenation. Text values pass through EscapeSql, while
            // refID and eventState go in as unquoted numbers.
            String sql = "INSERT INTO CHXD.S3EvtLog (  ";
            sql = sql
            + "	D, SQLD, ECode, EName, EDesc, EGCode, RefID, RefNo, EvtState)VALUES(";
            sql = sql + JALBEZA.localsetting.SQLgetDate() + ", ";
            // SQLgetDate is called again here, and the result is formatted through
            // getDateTimeString in EN form for the SQLD column.
            sql = sql + "N'" + ValidationUtil.getDateTimeString(JALBEZA.localsetting.SQLgetDate(), "EN") + "', ";
            sql = sql + "'" + EscapeSql(eventCode) + "', ";
            sql = sql + "N'" + EscapeSql(eventName) + "', ";
            sql = sql + "N'" + EscapeSql(eventDescription) + "', ";
            sql = sql + "'" + EscapeSql(eventGroupCode) + "', ";
            sql = sql + refID + ", ";
            sql = sql + "'" + EscapeSql(refNo) + "', ";
            sql = sql + eventState + " )";
            long rID = 0;
            // Returns executeSQL's status string instead of throwing: "SUCCESSFUL", or "ERROR"
            // plus the exception text.
            return DBUtils.executeSQL("WriteToDatabase", sql, "S3EvtLog", ref rID, "I");
        }
        private static string EscapeSql(string value)
        {
            // A null value comes back null, and the concatenation then turns it into an empty
            // quoted ''.
            return value == null ? null : value.Replace("'", "''");
        }
        public static Boolean WriteEventLog(String eventName, String eventDescription)
        {
            return WriteToFile("EventLog", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventName + "] - " + eventDescription, 20);
        }
        public static Boolean WriteEventLog(DateTime dateTime, String eventName, String eventDescription)
        {
            return WriteToFile("EventLog", dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventName + "] - " + eventDescription, 20);
        }
        public static Boolean WriteEventLogNotDB(DateTime dateTime, String eventName, String eventDescription)
        {
            return WriteToFile("WriteEventLogNotDB", dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventName + "] - " + eventDescription, 20);
        }
        public static Boolean WriteEventLog(long Pump, DateTime dateTime, String eventName, String eventDescription)
        {
            // Each pump gets its own PumpLog<n> file set, with 3 files kept per pump.
            return WriteToFile("PumpLog" + Pump.ToString(), dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventName + "] - " + eventDescription, 3);
        }

        public static Boolean WriteSQLEventLog(EventLog eventLog, Boolean debugMode)
        {
            // Writes to the same EventLog file as WriteEventLog, keeping 20 files.
            return WriteEventLog(eventLog.eventTime, eventLog.eventName, eventLog.eventDescription);
        }

        public static Boolean WriteErrorLog(String description)
        {
            return WriteToFile("ErrorLog", DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " |Error| " + description, 20);
        }
        public static Boolean WriteErrorLog(DateTime dateTime, String description, String name)
        {
            return WriteToFile("ErrorLog", dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " |Error " + name + "| " + description, 20);
        }
        public static Boolean WriteErrorLogNotDB(DateTime dateTime, String description, String name)
        {
            // A separate file set that keeps 10 files instead of the 20 that ErrorLog keeps.
            return WriteToFile("WriteErrorLogNotDB", dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " |Error " + name + "| " + description, 10);
        }
        public static bool WriteSQLErrorLog(ErrorLog errorLog, Boolean debugMode)
        {
            // Goes to the shared ErrorLog file, with the record's name in the line header.
            return WriteErrorLog(errorLog.errorTime, errorLog.description, errorLog.Name);
        }
        public static bool WriteSocketLog(DateTime dateTime, String eventName, String eventDescription)
        {
            return WriteToFile("SocketLog", dateTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventName + "] - " + eventDescription, 20);
        }
        public static bool WriteSQLLog(DateTime logTime, String logStatus, String logSQL)
        {
            return WriteToFile("SQLLog", logTime.ToString("yyyy-MM-dd HH:mm:ss.fff") + ": [" + logStatus + "] - " + logSQL, 20);
        }
        public static void DeleteAllFile(string folderPath, string fileType)
        {
            try
            {
                string[] fileList = Directory.GetFiles(folderPath);
                foreach (string file in fileList)
                {
                    // Matches on the full path, so a fileType that appears in folderPath selects
                    // every file in the folder.
                    if (file.Contains(fileType))
                        File.Delete(file);
                }
            }
            catch (Exception ex)
            {
                // Any failure, including a missing folder, is printed and ends the loop, leaving
                // the remaining files in place.
                Console.WriteLine(ex.Message + ex.StackTrace);
            }
        }
    }
}
