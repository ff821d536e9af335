/*
 * Configures the global Serilog logger. The console receives Warning and above, while the debug
 * output and a daily rolling file in the logs folder under the maps folder receive every level.
 * Each log file is capped at 100,000,000 bytes, and logging calls made before IniciaLog runs go to
 * whichever logger was set before it.
 */
using System.IO;
using Cyreren.Services;
using Serilog;
using Serilog.Events;

namespace ValraRen.Services;

public static partial class LogService
{
    public static void IniciaLog()
    {
        var path = Path.Combine(PastasPadrao.GetPastaMapas(), "logs", "log_.txt");
        
        Log.Logger = new LoggerConfiguration().WriteTo
                                              .Console(LogEventLevel.Warning, "[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}")
                                              .WriteTo
                                              .Debug(LogEventLevel.Verbose, "[{Timestamp:HH:mm:ss} {Level:u3}] {Message:lj}{NewLine}{Exception}")
                                              .WriteTo
                                              .File(path, LogEventLevel.Verbose, "{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {Message:lj}{NewLine}{Exception}",
                                                    fileSizeLimitBytes: 100000000, rollingInterval: RollingInterval.Day, flushToDiskInterval: TimeSpan.FromDays(30))
                                              .CreateLogger();
    }
}
