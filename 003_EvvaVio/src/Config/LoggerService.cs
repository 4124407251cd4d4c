/*
 * Lazily built, thread-safe Serilog logger shared by the process. It writes every level to the
 * console and to files in ./Logs, which roll daily and also when a file reaches 5242880 bytes (5 ×
 * 1024 × 1024); 30 files are kept.
 */
using System;
using Serilog;
using Serilog.Events;

namespace EvvaVio.Config;

public sealed class LoggerService
{
    private static readonly Lazy<LoggerService> Lazy = new Lazy<LoggerService>(() => new LoggerService());
    private readonly ILogger _iLogger;

    private LoggerService()
    {
        _iLogger = new LoggerConfiguration()
            .WriteTo.Console(LogEventLevel.Verbose, "[{Level:u3}] ==> [{Timestamp:dd/MM/yyyy HH:mm:ss.fff}] {Message:lj} {NewLine}{Exception}")
            .WriteTo.File("./Logs/log-.txt", LogEventLevel.Verbose,
                "[{Level:u3}] ==> [{Timestamp:dd/MM/yyyy HH:mm:ss.fff}] {Message:lj} {NewLine}{Exception}",
                fileSizeLimitBytes: 5242880, rollingInterval:RollingInterval.Day, rollOnFileSizeLimit: true, retainedFileCountLimit:30)
            .CreateLogger();
    }

    public static ILogger Instance()
    {
        return Lazy.Value._iLogger;
    }
}
