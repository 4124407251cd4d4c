/*
 * Configures log4net in code, once, in the static constructor that runs before any logger is
 * handed out: the root gets a daily file appender under Logs, and the logger named Trace gets its
 * own daily appender under Logs/Trace. CreateLogger and CreateTraceLogger wrap the loggers in
 * CustomLogger, and the cleanup methods trim old files in each folder.
 */
using System;
using System.IO;
using System.Linq;
using log4net;
using log4net.Appender;
using log4net.Core;
using log4net.Layout;
using log4net.Repository.Hierarchy;

namespace EvvaVio.LoggerConfig
{
    /// <summary>
    /// Loggers of the service: every class logs to Logs/log-yyyyMMdd.txt, the trace logger (messages to and
    /// from clients) to Logs/Trace/trace-yyyyMMdd.txt, beside the program.
    /// </summary>
    public static class LoggerFactory
    {
        private const string TraceLoggerName = "Trace";
        private static readonly string LogFolder = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Logs");
        private static readonly string TraceFolder = Path.Combine(LogFolder, "Trace");

        static LoggerFactory()
        {
            var hierarchy = (Hierarchy)LogManager.GetRepository(typeof(LoggerFactory).Assembly);
            hierarchy.Root.Level = Level.All;
            hierarchy.Root.AddAppender(CreateAppender(LogFolder, "log-"));
            var trace = (Logger)hierarchy.GetLogger(TraceLoggerName);
            // Without this, trace messages would also reach the root appender and fill the main
            // log.
            trace.Additivity = false;
            trace.AddAppender(CreateAppender(TraceFolder, "trace-"));
            hierarchy.Configured = true;
        }

        public static CustomLogger CreateLogger(Type type)
        {
            return new CustomLogger(LogManager.GetLogger(type).Logger);
        }

        public static CustomLogger CreateTraceLogger()
        {
            // Looked up in the same assembly repository the static constructor configured, so it
            // gets the Trace appender.
            return new CustomLogger(LogManager.GetLogger(typeof(LoggerFactory).Assembly, TraceLoggerName).Logger);
        }

        /// <summary>
        /// Keeps the newest maxFiles log files and deletes the others.
        /// </summary>
        public static void CleanupLogFilesFromConfig(int maxFiles) => Cleanup(LogFolder, maxFiles);

        public static void CleanupTraceLogFilesFromConfig(int maxFiles) => Cleanup(TraceFolder, maxFiles);

        private static void Cleanup(string folder, int maxFiles)
        {
            if (!Directory.Exists(folder)) return;
            // Newest first by last write time, so Skip(maxFiles) spares the newest ones; maxFiles
            // 0 deletes every file in the folder, whatever its name.
            foreach (var file in Directory.GetFiles(folder).OrderByDescending(File.GetLastWriteTime).Skip(maxFiles))
            {
                File.Delete(file);
            }
        }

        private static IAppender CreateAppender(string folder, string prefix)
        {
            var layout = new PatternLayout("[%level] %date{dd/MM/yyyy HH:mm:ss.fff} %logger - %message%newline%exception");
            layout.ActivateOptions();
            // With StaticLogFileName false the name is the prefix plus the date pattern, as
            // log-yyyyMMdd.txt, rolling to a new file each day; MinimalLock holds the file only
            // while writing.
            var appender = new RollingFileAppender
            {
                File = Path.Combine(folder, prefix),
                AppendToFile = true,
                RollingStyle = RollingFileAppender.RollingMode.Date,
                DatePattern = "yyyyMMdd'.txt'",
                StaticLogFileName = false,
                LockingModel = new FileAppender.MinimalLock(),
                Layout = layout
            };
            appender.ActivateOptions();
            return appender;
        }
    }
}
