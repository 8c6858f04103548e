using System;
using System.IO;

namespace NbsEventLogger
{
    /// <summary>
    /// The program's event logger: every event is written as one line (time, log name, type, target, text)
    /// to the log file given at construction. Every target ends in that file; there is no Windows event log here.
    /// </summary>
    public class NBSEventLogger
    {
        /// <summary>Kinds of event, as the parts name them.</summary>
        public enum LogType
        {
            Unknown, Info, Information, SystemInformation, Error, Errors, ERR, ErrorLog, LogError, elError,
            SystemError, Critical, Exception, FileAndEvent
        }

        /// <summary>Where an event is meant to go. LOGFILE also serves VB's LogFile (VB ignores case).</summary>
        public enum LogTargets
        {
            File, FILEONLY, LOGFILE, EventLog, EventLogFile, EventViewer, Database, MSGBOX, Local, LogAndSend,
            LogToTraceListner, All
        }

        private readonly string logFile;
        private readonly string logName;
        private readonly object sync = new object();

        /// <param name="path">the log file; its folder is created when missing</param>
        /// <param name="name">the log's name, written on each line</param>
        /// <param name="append">false starts the file afresh</param>
        public NBSEventLogger(string path, string name, bool append)
        {
            logFile = path;
            logName = name;
            string dir = Path.GetDirectoryName(Path.GetFullPath(path));
            if (!Directory.Exists(dir)) Directory.CreateDirectory(dir);
            if (!append) File.WriteAllText(path, "");
        }

        /// <summary>A second name for the same log: same file, same name, same lock.</summary>
        protected NBSEventLogger(NBSEventLogger other)
        {
            logFile = other.logFile;
            logName = other.logName;
            sync = other.sync;
        }

        public void LogEvent(LogType type, LogTargets target, string message)
        {
            string line = DateTime.Now.ToString("yyyy-MM-dd HH:mm:ss.fff") + "\t" + logName + "\t" + type + "\t" + target
                + "\t" + message + Environment.NewLine;
            lock (sync)
            {
                File.AppendAllText(logFile, line);
            }
        }
    }
}
