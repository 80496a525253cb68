/*
 * Adapts a caller-supplied callback into an ILogger. Each entry is passed on unchanged, any
 * exception thrown by the callback is swallowed so logging never fails the caller, and disposing
 * does nothing.
 */
using System;

namespace PQView.Core.Logger
{
    public class DelegateLogger : ILogger
    {
        private Action<LogLevel, DateTime, TimeSpan, string, string> logDelegate;


        public DelegateLogger(Action<LogLevel, DateTime, TimeSpan, string, string> logDlg)
        {
            logDelegate += logDlg;
        }

        void ILogger.Log(LogLevel level, DateTime timestamp, TimeSpan ts, string context, string message)
        {
            try
            {
                if (logDelegate != null)
                {
                    logDelegate(level, timestamp, ts, context, message);
                }
            }
            catch
            {
                //We just ignore errors.
            }
        }

        void IDisposable.Dispose()
        {
        }
    }

}
