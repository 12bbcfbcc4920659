using System;
using System.IO;
using System.Xml;
using log4net;
using log4net.Config;
using System.Diagnostics;

namespace DriverTransport
{
    public static partial class DeveloperLog
    {
        public const string LOG_CONF_DIR = @"C:\Program Files\BrasaVik";
        private static readonly ILog m_log;

        static DeveloperLog()
        {
            var processName = Process.GetCurrentProcess().ProcessName.Replace(StringDecryptor.Decode("", 5), string.Empty);
            if (processName.Contains(StringDecryptor.Decode("", 8)))
            {
                processName = processName.Substring(0, processName.IndexOf(StringDecryptor.Decode("", 3)));
            }

            var file = Path.Combine(StringDecryptor.Decode("", 3), string.Format(StringDecryptor.Decode("", 1), processName));
            var xmlDoc = new XmlDocument();

            if (File.Exists(file))
            {
                xmlDoc.Load(file);
                XmlConfigurator.Configure(xmlDoc.DocumentElement);
            }
            else
            {
                BasicConfigurator.Configure();
            }

            m_log = LogManager.GetLogger(StringDecryptor.Decode("", 0));
        }

        public static void LogDebug(string msg)
        {
            m_log.Debug(msg);
        }

        public static void LogDebug(string format, params object[] args)
        {
            m_log.DebugFormat(format, args);
        }

        public static void LogError(string msg)
        {
            m_log.Error(msg);
        }

        public static void LogError(string format, params object[] args)
        {
            m_log.ErrorFormat(format, args);
        }

        public static void LogInfo(string msg)
        {
            m_log.Info(msg);
        }

        public static void LogInfo(string format, params object[] args)
        {
            m_log.InfoFormat(format, args);
        }
    }
}
