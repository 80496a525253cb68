/*
 * Writes log entries as text lines to a file and echoes them to standard output when running
 * interactively. It rotates to a new timestamped file when the written size or the file's age
 * passes a limit. The constructor fixes the folder, app name and limits, creates the folder and
 * opens the first file through NewLogFile. Log formats each entry, counts its size, rotates if
 * needed and flushes after every write. One static lock is shared by all instances, so writes from
 * every FileLogger are serialized.
 */
using System;
using System.Text;

namespace PQView.Core.Logger
{
    class FileLogger : ILogger
    {
        private readonly static object m_logLock = new object();
        /// <summary>
        /// Kilobytes (1000 bytes each) counted for the current file; rotation resets it to 0.
        /// </summary>
        private double m_KB = 0;
        /// <summary>
        /// Time the current file was opened; the file's age for rotation is measured from here.
        /// </summary>
        private DateTime m_Initalized = new DateTime();
        private DateTime m_lastTime = new DateTime();
        private string m_filePath = "";
        private string m_folder = "";
        private string m_app;
        private double m_maxKB = 1024;
        private long m_maxHours = 24;

        private System.IO.StreamWriter m_logStream = null;
        private System.IO.StreamWriter m_consoleStream = null;

        /// <summary>
        /// maxKB defaults to 10240 and maxHours to 24; Log replaces values below 1 with 1024 and 24
        /// when it checks them.
        /// </summary>
        public FileLogger(string folder = "", string app = "", double maxKB = 10*1024, int maxHours = 24)
        {
            m_logStream = null;

            m_maxHours = maxHours;
            m_maxKB = maxKB;

            if (folder == "")
            {
                m_folder = Folders.CommonAppData + "\\Logs";
            }
            else
            {
                m_folder = folder;
            }

            if (app == "")
            {
                m_app = "PQView4";
            }
            else
            {
                m_app = app;
            }

            System.IO.Directory.CreateDirectory(m_folder);

            NewLogFile();
        }

        private void NewLogFile()
        {
            try
            {
                if (!System.IO.Directory.Exists(m_folder))
                {
                    return;
                }

                m_lastTime = DateTime.Now;
                m_filePath = m_folder + "\\" + m_app;
                // The file name is the app name, a space, the opening time as yyyy-MM-dd HH-mm-ss,
                // and .log. Because the file is opened in append mode, a second rotation within
                // the same second continues the same file.
                m_filePath = m_filePath + m_lastTime.ToString(" yyyy-MM-dd HH-mm-ss") + ".log";


                if (m_logStream != null)
                {
                    try
                    {
                        m_logStream.Close();
                        m_logStream.Dispose();
                    }
                    catch
                    {
                    }
                }

                m_Initalized = DateTime.Now;
                m_KB = 0;
                m_logStream = new System.IO.StreamWriter(m_filePath, true);

                // A new console writer is created on every rotation.
                if (Environment.UserInteractive)
                {
                    m_consoleStream = new System.IO.StreamWriter(Console.OpenStandardOutput());
                }
            }
            catch
            {
                //(ignore)
            }
        }

        void ILogger.Log(LogLevel level, DateTime timestamp, TimeSpan ts, string context, string message)
        {
            try
            {
                lock(m_logLock)
                {
                    m_lastTime = timestamp;

                    // Twelve spaces match the width of the millisecond column (two spaces, five
                    // digits and " ms  "), which keeps lines aligned when there is no gap.
                    string stmps = "            ";
                    // The whole gap in milliseconds, so a gap of 2.5 s prints as 2500 ms.
                    if ((long)ts.TotalMilliseconds > 0)
                    {
                        stmps = "  " + ((long)ts.TotalMilliseconds).ToString().PadLeft(5) + " ms  ";
                    }
                    
                    string s = timestamp.ToString("dd.MM.yyyy HH:mm:ss.fff")+stmps+"   [" + Enum.GetName(level.GetType(), level) + "] " + context + ": " + message + Environment.NewLine;
                    m_KB += Encoding.UTF8.GetByteCount(s)*1.0/1000.0;

                    // New log file if the size or age limit is reached
                    double hoursDiff = timestamp.Subtract(m_Initalized).TotalHours;
                    // The check runs after the new line is counted but before it is written. The
                    // line that crosses a limit therefore goes into the new file, while the fresh
                    // counter starts at 0 without it.
                    if ((m_KB >= ((m_maxKB < 1) ? 1024 : m_maxKB)) || (hoursDiff > ((m_maxHours < 1) ? 24 : m_maxHours)))
                    {
                        NewLogFile();
                    }

                    
                    if (m_logStream != null)
                    {
                        m_logStream.Write(s);

                        m_logStream.Flush();
                    }
                    if (m_consoleStream != null)
                    {
                        m_consoleStream.Write(s);
                        m_consoleStream.Flush();
                    }
                }
            }
            catch
            {
                //(ignore)
            }
        }

        /// <summary>
        /// Only the file writer is released here; the console writer is left as it is.
        /// </summary>
        void IDisposable.Dispose()
        {
            lock (m_logLock)
            {
                if (m_logStream != null)
                {
                    m_logStream.Dispose();
                    m_logStream = null;
                }
            }
        }
    }


}
