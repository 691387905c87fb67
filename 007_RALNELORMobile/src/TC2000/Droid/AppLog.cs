/*
 * Implements the app's ILog by appending one text line per message to a file in the personal
 * folder. Every level-specific method formats its text and passes it to Log(type, message, ex),
 * which builds the line and writes it. No file handle is kept open between calls.
 */
using System;
using System.IO;
using Android.Text.Format;
using RALNELOR.Mobile.Massive;

namespace RALNELOR.Mobile.TC2000.Droid
{
    class AppLog : RALNELOR.Mobile.Massive.ILog
    {
        private string _fileName;

        public AppLog() : this("tc2000-log.txt") 
        {
        }
        
        private AppLog(string fileName)
		{
            _fileName = fileName;
        }

        public string FileName { get { return _fileName; } }

        public void Debug(string message)
        {
            Log(ILog.LogType.DEBUG, message);
        }

        /// <summary>
        /// string.Format is applied only in the params overloads, so literal braces in message must
        /// be doubled here but not in Debug(string).
        /// </summary>
        public void Debug(string message, params string[] args)
        {
            Debug(string.Format(message, args));
        }

        public void Error(string message, Exception ex)
        {
            Log(ILog.LogType.ERROR, message, ex);
        }

        public void Info(string message)
        {
            Log(ILog.LogType.INFO, message);
        }

        public void Info(string message, params string[] args)
        {
            Info(string.Format(message, args));
        }

        /// <summary>
        /// Builds the line from a level tag (empty for an unlisted type), the short date and short
        /// time with no separator between them, the message, and the exception message and stack
        /// trace if one is given. Any failure, including a file error, is swallowed, so logging
        /// never throws to the caller.
        /// </summary>
        public void Log(ILog.LogType type, string message, Exception ex)
        {
            try
            {
                string logmessage = "";
                switch (type)
                {
                    case ILog.LogType.INFO:
                        logmessage = "[INFO] "; break;
                    case ILog.LogType.DEBUG:
                        logmessage = "[DEBUG] "; break;
                    case ILog.LogType.WARN:
                        logmessage = "[WARN] "; break;
                    case ILog.LogType.ERROR:
                        logmessage = "[ERROR] "; break;
                }
                logmessage = logmessage + DateTime.Now.ToShortDateString() + DateTime.Now.ToShortTimeString() + " " + message;
                if (ex != null)
                {
                    logmessage = logmessage + " " + ex.Message + " StackTrace:" + ex.StackTrace;
                }
                File.AppendAllText(PathToFile(), logmessage + System.Environment.NewLine);
            }
            catch (Exception)
            {
            }
        }

        public void Log(ILog.LogType type, string message)
        {
            Log(type, message, null);
        }

        public void Warn(string message)
        {
            Log(ILog.LogType.WARN, message);
        }

        public void Warn(string message, params string[] args)
        {
            Warn(string.Format(message, args));
        }

        //-------------------------------------------------------[private]--

        private string PathToFile()
        {
            // The public constructor fixes the name to tc2000-log.txt, which is combined here with
            // the personal special folder.
            return System.IO.Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.Personal), FileName);
        }
    }
}
