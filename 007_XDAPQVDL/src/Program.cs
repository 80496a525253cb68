using System.Threading;

namespace XDAPQVDL
{
    public static class Program
    {
        /// <summary>
        /// Logs to the console, starts the export passes and keeps the process alive; the licence
        /// check in Start ends it when the licence is not valid.
        /// </summary>
        public static void Main()
        {
            log4net.Config.BasicConfigurator.Configure();
            new DataExportEngine().Start();
            Thread.Sleep(Timeout.Infinite);
        }
    }
}
