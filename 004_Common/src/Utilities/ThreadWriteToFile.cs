using System;
using System.Collections.Generic;
using System.Threading;
using System.Dynamic;
using Common.Model;
using Newtonsoft.Json;
using Common.Utilities;
using System.Net.Sockets;
using JALBEZA;

namespace Common.Utilities
{
    #region Log Datatype
    public class EventLog
    {
        public long Pump { get; set; }
        public DateTime eventTime { get; set; }
        public string eventName { get; set; }
        public string eventDescription { get; set; }
        public string id { get; set; }
        public int Flag { get; set; }

        public EventLog(string eventName, string eventDescription, string Id, int Flag)
        {
            Pump = 0;
            eventTime = DateTime.Now;
            this.eventName = eventName;
            this.eventDescription = eventDescription;
            this.id = Id;
            this.Flag = Flag;
        }

        public string ToSQLEventLog()
        {
            try
            {
                int currentLengthvpc = Math.Min(eventDescription.Length, 990);
                return @"Insert into S3MEventLog (Id, Name, EventTime, AyDate, Des, Flag) Values ('" + id.Replace("'", "''") + "', '" + eventName.Replace("'", "''") + "', N'" + eventTime.ToString() + "', " + localsetting.SQLgetDate().ToString() + ", N'"
                    + eventDescription.Substring(0, currentLengthvpc).Replace("'", "`") + "', " + Flag.ToString() + ");";
            }
            catch
            {
                return "";
            }
        }

        public EventLog(string eventName, string eventDescription)
        {
            id = "0";
            Pump = 0;
            eventTime = DateTime.Now;
            this.eventName = eventName;
            this.eventDescription = eventDescription;
            Flag = 0;
        }

        public EventLog(long PumpId, string eventName, string eventDescription)
        {
            id = "0";
            Pump = PumpId;
            eventTime = DateTime.Now;
            this.eventName = eventName;
            this.eventDescription = eventDescription;
            Flag = 0;
        }
    }

    public class SocketLog
    {
        public DateTime eventTime { get; set; }
        public string eventName { get; set; }
        public string eventDescription { get; set; }

        public SocketLog(string eventName, string eventDescription)
        {
            eventTime = DateTime.Now;
            this.eventName = eventName;
            this.eventDescription = eventDescription;
        }
    }

    public class ErrorLog
    {
        public string id { get; set; }
        public DateTime errorTime;
        public string description { get; set; }
        public string Name { get; set; }

        public ErrorLog(string description)
        {
            id = "0";
            Name = "";
            errorTime = DateTime.Now;
            this.description = description;
        }

        public ErrorLog(string name, string description)
        {
            id = "0";
            Name = name;
            errorTime = DateTime.Now;
            this.description = description;
        }

        public string ToSQLErrorLog()
        {
            try
            {
                int currentLengthvpc = Math.Min(description.Length, 990);
                return @"Insert into S3MErrorLog (Id, Name, Time, AyDate, Description) Values ('" + id.Replace("'", "''") + "', '" + Name.Replace("'", "''") + "', N'" + errorTime.ToString() + "', " + localsetting.SQLgetDate().ToString() + ", N'"
                    + description.Substring(0, currentLengthvpc).Replace("'", "`") + "');";
            }
            catch
            {
                return "";
            }
        }
    }

    public class SQLLog
    {
        public DateTime logTime { get; set; }
        public string logStatus { get; set; }
        public string logSQL { get; set; }

        public SQLLog(string logStatus, string logSQL)
        {
            logTime = DateTime.Now;
            this.logStatus = logStatus;
            this.logSQL = logSQL;
        }
    }
    #endregion

    public class ThreadWriteToFile
    {
        static Queue<EventLog> queueEventLogs = new Queue<EventLog>();
        static Queue<ErrorLog> queueErrorLogs = new Queue<ErrorLog>();
        static Queue<SocketLog> queueSocketLogs = new Queue<SocketLog>();
        static Queue<SQLLog> queueSQLLogs = new Queue<SQLLog>();
        static readonly object startLock = new object();
        static bool workersStarted;

        public bool debugMode { get; set; }

        public ThreadWriteToFile()
        {
            debugMode = true;
            doWorkWriteLog("");

        }

        public ThreadWriteToFile(bool debugMode)
        {
            this.debugMode = debugMode;
            doWorkWriteLog("");
        }

        public void doWorkWriteLog(string wsuri)
        {
            try
            {
                lock (startLock)
                {
                    if (workersStarted)
                    {
                        return;
                    }
                    workersStarted = true;
                }

                #region Thread Socket

                new Thread(() =>
                {
                    while (true)
                    {

                        while (queueSocketLogs.Count > 0)
                        {
                            if (debugMode)
                            {
                                SocketLog socketLog;
                                lock (queueSocketLogs)
                                {
                                    socketLog = queueSocketLogs.Peek();
                                }
                                if (socketLog != null)
                                {
                                    if (WriteLog.WriteSocketLog(socketLog.eventTime, socketLog.eventName, socketLog.eventDescription))
                                    {
                                        lock (queueSocketLogs) { queueSocketLogs.Dequeue(); }
                                    }
                                }
                                else
                                {
                                    lock (queueSocketLogs) { queueSocketLogs.Dequeue(); }
                                }
                            }
                            else
                            {
                                queueSocketLogs = new Queue<SocketLog>();
                            }

                            Thread.Sleep(1);
                        }

                        Thread.Sleep(2000);
                    }
                }) { IsBackground = true }.Start();
                #endregion

                #region Thread Event Log
                new Thread(() =>
                {
                    while (true)
                    {
                        while (queueEventLogs.Count > 0)
                        {
                            EventLog eventLog;
                            lock (queueEventLogs)
                            {
                                eventLog = queueEventLogs.Peek();
                            }
                            if (eventLog != null)
                            {
                                if (eventLog.Pump == 0)
                                {
                                    if (WriteLog.WriteSQLEventLog(eventLog, debugMode))
                                    {
                                        lock (queueEventLogs) { queueEventLogs.Dequeue(); }
                                    }
                                }
                                else
                                {
                                    if (WriteLog.WriteEventLog(eventLog.Pump, eventLog.eventTime, eventLog.eventName, eventLog.eventDescription))
                                    {
                                        lock (queueEventLogs) { queueEventLogs.Dequeue(); }
                                    }
                                }
                            }
                            else
                            {
                                lock (queueEventLogs) { queueEventLogs.Dequeue(); }
                            }

                            Thread.Sleep(1);
                        }

                        Thread.Sleep(2000);
                    }
                }) { IsBackground = true }.Start();
                #endregion

                #region Thread Error Log
                new Thread(() =>
                {
                    while (true)
                    {
                        while (queueErrorLogs.Count > 0)
                        {
                            ErrorLog errorLog;
                            lock (queueErrorLogs)
                            {
                                errorLog = queueErrorLogs.Peek();
                            }
                            if (errorLog != null)
                            {
                                if (WriteLog.WriteSQLErrorLog(errorLog, debugMode))
                                {
                                    lock (queueErrorLogs) { queueErrorLogs.Dequeue(); }
                                }
                            }
                            else
                            {
                                lock (queueErrorLogs) { queueErrorLogs.Dequeue(); }
                            }

                            Thread.Sleep(1);
                        }

                        Thread.Sleep(2000);
                    }
                }) { IsBackground = true }.Start();
                #endregion

                #region Thread SQL Log

                new Thread(() =>
                {
                    while (true)
                    {

                        while (queueSQLLogs.Count > 0)
                        {
                            SQLLog sqlLog;
                            lock (queueSQLLogs)
                            {
                                sqlLog = queueSQLLogs.Peek();
                            }
                            if (sqlLog != null)
                            {
                                if (WriteLog.WriteSQLLog(sqlLog.logTime, sqlLog.logStatus, sqlLog.logSQL))
                                {
                                    lock (queueSQLLogs) { queueSQLLogs.Dequeue(); }
                                }
                            }
                            else
                            {
                                lock (queueSQLLogs) { queueSQLLogs.Dequeue(); }
                            }

                            Thread.Sleep(1);
                        }

                        Thread.Sleep(2000);
                    }
                }) { IsBackground = true }.Start();
                #endregion
            }
            catch (Exception e)
            {
                WriteLog.WriteErrorLog("Function 'doWorkWriteLog': Exception: " + e.Message + " " + e.StackTrace);
            }
        }

        public void Enqueue(EventLog eventLog)
        {
            lock (queueEventLogs)
            {
                queueEventLogs.Enqueue(eventLog);
            }
            if (debugMode)
            {
                Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " EVENT: [" + eventLog.eventName + "] - " + eventLog.eventDescription);
            }
        }

        public int getNumberEventLogs()
        {
            return queueEventLogs.Count;
        }

        public void Enqueue(ErrorLog errorLog)
        {
            lock (queueErrorLogs)
            {
                queueErrorLogs.Enqueue(errorLog);
            }
            if (debugMode)
            {
                Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " ERROR: " + errorLog.description);
            }
        }

        public int getNumberErrorLogs()
        {
            return queueErrorLogs.Count;
        }

        public void Enqueue(SocketLog socketLog)
        {
            lock (queueSocketLogs)
            {
                queueSocketLogs.Enqueue(socketLog);
            }
            if (debugMode)
            {
                Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " SOCKET: [" + socketLog.eventName + "] - " + socketLog.eventDescription);
            }
        }

        public int getNumberSocketLogs()
        {
            return queueSocketLogs.Count;
        }

        public void Enqueue(SQLLog sqlLog)
        {
            lock (queueSQLLogs)
            {
                queueSQLLogs.Enqueue(sqlLog);
            }
            if (debugMode)
            {
                Console.WriteLine(DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + " SQL: [" + sqlLog.logStatus + "] - " + sqlLog.logSQL);
            }
        }

        public int getNumberSQLLogs()
        {
            return queueSQLLogs.Count;
        }
    }
}
