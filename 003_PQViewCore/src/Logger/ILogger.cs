using System;

namespace PQView.Core.Logger
{
    /// <summary>
    /// Severity of a log entry; Log drops entries below Log.Level, so the values rise with
    /// severity (the same values as PQView.PQDMLib.LogLevel).
    /// </summary>
    public enum LogLevel
    {
        DeepDebug = 1,
        Debug = 2,
        Info = 3,
        Warning = 4,
        Error = 5,
        CriticalError = 6
    }

    /// <summary>
    /// A sink registered with Log.AddLogger; Log.RemoveLogger disposes it.
    /// </summary>
    public interface ILogger : IDisposable
    {
        void Log(LogLevel level, DateTime timestamp, TimeSpan timeSpan, string context, string message);
    }
}
