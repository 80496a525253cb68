/*
 * A static logging hub: callers report an entry with a level, context and message, and every
 * registered ILogger receives it. Each logger gets the same timestamp and the time elapsed since
 * the previous accepted entry. The logger list, level and last time are all guarded by locking the
 * list, so registration, level changes and logging can run from several threads. Entries below the
 * current Level, which starts at Error, are dropped before they reach any logger. The per-level
 * helpers and LogException all pass through LogEntry.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Text;

namespace PQView.Core.Logger
{
    public class Log
    {
        static List<ILogger> loggers;
        static LogLevel logLevel;
        /// <summary>
        /// Time of the last entry that passed the level filter; entries that are filtered out don't
        /// move it.
        /// </summary>
        static DateTime lastLogTime;

        static Log()
        {
            loggers = new List<ILogger>();
            lastLogTime = DateTime.Now;
            logLevel = LogLevel.Error;
        }

        public static LogLevel Level
        {
            get
            {
                lock (loggers)
                {
                    return logLevel;
                }
            }

            set
            {
                lock (loggers)
                {
                    logLevel = value;
                }
            }
        }

        public static void AddLogger(ILogger logger)
        {
            lock(loggers)
            {
                // The same instance is registered only once; duplicates are ignored.
                if (!loggers.Contains(logger))
                {
                    loggers.Add(logger);
                }
            }
        }

        public static void RemoveLogger(ILogger logger)
        {
            lock(loggers)
            {
                if ((logger != null) && (loggers.Contains(logger)))
                {
                    // A removed logger is also disposed, so the caller must not keep using it;
                    // errors from Dispose are ignored.
                    loggers.Remove(logger);
                    try
                    {
                        logger.Dispose();
                    }
                    catch
                    {
                    }
                }
            }
        }

        public static void InitDefaultLogger(string app = "")
        {
            // Adds a file logger with a 10240 KB and 24 hour limit only when nothing is registered
            // yet, so it never sits beside a logger added explicitly.
            if ((loggers == null) || (loggers.Count == 0))
            {
                AddLogger(new FileLogger("", app, 10*1024, 24));
            }
        }

        public static void AddLogger(Action<LogLevel, DateTime, TimeSpan, string, string> logDelegate)
        {
            // Failures while creating the wrapper are swallowed and leave the list unchanged.
            try
            {
                AddLogger(new DelegateLogger(logDelegate));
            }
            catch
            {

            }
        }

        public static void LogEntry(LogLevel level, string context, string message)
        {
            // An exception from a logger stops delivery to the remaining loggers, leaves
            // lastLogTime unchanged and is swallowed, so logging never throws to the caller.
            try
            {
                lock (loggers)
                {
                    // Only entries whose level is not lower than the current Level in LogLevel's
                    // order reach the loggers; the check and the delivery happen under the same
                    // lock.
                    if (level >= logLevel)
                    {
                        DateTime dt = DateTime.Now;
                        foreach (ILogger logger in loggers)
                        {
                            if (logger != null)
                            {
                                // Every logger gets the same timestamp and gap, e.g. accepted
                                // entries at 10:00:00.000 and 10:00:02.500 give a gap of 2500 ms.
                                logger.Log(level, dt, dt.Subtract(lastLogTime), context, message);
                            }
                        }
                        lastLogTime = dt;
                    }
                }
            }
            catch
            {
            }
        }

        #region Convenience functions for logging at log levels
        public static void CriticalError(string context, string message)
        {
            LogEntry(LogLevel.CriticalError, context, message);
        }

        public static void Error(string context, string message)
        {
            LogEntry(LogLevel.Error, context, message);
        }

        public static void Warning(string context, string message)
        {
            LogEntry(LogLevel.Warning, context, message);
        }

        public static void Info(string context, string message)
        {
            LogEntry(LogLevel.Info, context, message);
        }

        public static void Debug(string context, string message)
        {
            LogEntry(LogLevel.Debug, context, message);
        }

        public static void DeepDebug(string context, string message)
        {
            LogEntry(LogLevel.DeepDebug, context, message);
        }

        public static void LogException(string context, Exception exc)
        {
            var message = new StringBuilder();

            // The inner exception is written before the outer one, and only one level of nesting
            // is included.
            if (exc.InnerException != null)
            {
                message.Append("Inner Exception Type: ");
                message.AppendLine(exc.InnerException.GetType().ToString());
                message.Append("Inner Exception: ");
                message.AppendLine(exc.InnerException.Message);
                message.Append("Inner Source: ");
                message.AppendLine(exc.InnerException.Source);
                if (exc.InnerException.StackTrace != null)
                {
                    message.AppendLine("Inner Stack Trace: ");
                    message.AppendLine(exc.InnerException.StackTrace);
                }
            }

            message.Append("Exception Type: ");
            message.AppendLine(exc.GetType().ToString());
            message.AppendLine("Exception: " + exc.Message);
            message.AppendLine("Source: " + exc.Source);
            if (exc.StackTrace != null)
            {
                message.AppendLine("Stack Trace: ");
                message.AppendLine(exc.StackTrace);
            }

            message.AppendLine();

            // Exception reports are always logged at Error level.
            LogEntry(LogLevel.Error, context, message.ToString());
        }
        #endregion

    }
}
