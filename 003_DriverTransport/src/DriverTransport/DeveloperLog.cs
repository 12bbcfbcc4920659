using log4net;
using log4net.Config;
using System;
using System.Diagnostics;
using System.IO;
using System.Xml;

namespace DriverTransport
{
    /// <summary>
    /// Manages debug log messages using Log4Net.
    /// </summary>
    public static partial class DeveloperLog
    {
        /// <summary>
        /// The log component.
        /// </summary>
        private static ILog LogInstance;

        /// <summary>
        /// The log conf folder.
        /// </summary>
        public const string LOG_CONF_DIR = @"C:\Program Files\BrasaVik";

        static DeveloperLog()
        {
            Configure();
        }

        /// <summary>
        /// Configures Log4Net
        /// </summary>
        static void Configure()
        {
            string processName = null;
            string filename = null;
            var document = new XmlDocument();
            processName = Process.GetCurrentProcess().ProcessName.Replace(".vshost", string.Empty);

            if (processName.Contains("64"))
            {
                processName = processName.Substring(0, processName.IndexOf("64"));
            }

            filename = Path.Combine(LOG_CONF_DIR, string.Format("{0}.exe.Log4Net.conf", processName));
            if (File.Exists(filename))
            {
                document.Load(filename);

                XmlConfigurator.Configure(document.DocumentElement);
            }
            else
            {
                BasicConfigurator.Configure();
            }

            LogInstance = LogManager.GetLogger("driver.transport.logger");
        }

        /// <summary>
        /// Log debug.
        /// </summary>
        public static void LogDebug(string msg)
        {
            LogInstance.Debug(msg);
        }

        /// <summary>
        /// Log debug.
        /// </summary>
        public static void LogDebug(string format, params object[] args)
        {
            LogInstance.DebugFormat(format, args);
        }

        /// <summary>
        /// Log error.
        /// </summary>
        public static void LogError(string msg)
        {
            LogInstance.Error(msg);
        }

        /// <summary>
        /// Log error.
        /// </summary>
        public static void LogError(string format, params object[] args)
        {
            LogInstance.ErrorFormat(format, args);
        }

        /// <summary>
        /// Log info.
        /// </summary>
        public static void LogInfo(string msg)
        {
            LogInstance.Info(msg);
        }

        /// <summary>
        /// Log info.
        /// </summary>
        public static void LogInfo(string format, params object[] args)
        {
            LogInstance.InfoFormat(format, args);
        }
    }
}
