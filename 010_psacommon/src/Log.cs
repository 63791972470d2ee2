using System.Diagnostics;
using System;
using System.Text;
using System.IO;
using System.Threading;

namespace psacommon
{
	/// <summary>
	/// Writes in console and event log.
	/// </summary>
	public class Log
	{
		public const string ZALNOTOR_LOG_NAME = "Zalnotor";

		/// <summary>
		/// Create new source for Application log and check if it uses Zalnotor log.
		/// </summary>
		/// <returns></returns>
		public static string CreateZalnotorEventSource( string name )
		{
            using (new Mutex(true, "{F485C63C-FF60-4c1a-A4BF-A3958C9F3D32}"))
            {
                string zalnotorName = name;
                if (EventLog.SourceExists(name) &&
                    EventLog.LogNameFromSourceName(name, ".") == "Application")
                {
                    // If Perl interpreter (e.g. spamc.exe) uses 'Application' as a source name then
                    // we should rename this source name.
                    zalnotorName = "Zalnotor: " + name;
                }
                if (!System.Diagnostics.EventLog.SourceExists( zalnotorName ))
                {
                    System.Diagnostics.EventLog.CreateEventSource( zalnotorName, ZALNOTOR_LOG_NAME );
                }
                return zalnotorName;
            }
		}

        /// <summary>
        /// Write silense entry in event log.
        /// </summary>
        public static void WriteEntry(string message, EventLogEntryType type)
        {
            // Every failure is swallowed, including missing rights to look up or create event
            // sources, so logging never throws to the caller.
            try
            {
                WriteEntry(AppDomain.CurrentDomain.FriendlyName, message, type);
            }
            catch
            {
            }
        }
        
        /// <summary>
        /// Write silense entry with custom event source in event log.
        /// </summary>
        /// <param name="source">name of event source</param>
        /// <param name="message">message</param>
        /// <param name="type">message type</param>
        public static void WriteEntry(string source, string message, EventLogEntryType type)
        {
            try
            {
                // The source is checked, and created if needed, on every call before writing.
                EventLog.WriteEntry(CreateZalnotorEventSource(source), message, type);
            }
            catch 
            {
            }
        }

        /// <summary>
        /// Limit in characters for event log text. Example: a 10000-character message keeps its
        /// first 8000. Console output always gets the full text.
        /// </summary>
        protected const int maxMessageSize = 8000;

        /// <summary>
        /// Writes the messages in console.
        /// </summary>
        public static bool OutToConsole
        {
            get
            {
                return m_outToConsole;
            }
            set
            {
                m_outToConsole = value;
            }
        }

		/// <summary>
		/// Return log in Application 
		/// </summary>
		public static EventLog AppEventLog
		{
			get
			{
				// The source is registered before first use so that later WriteEntry calls find
				// it. The log object is then cached for the process.
				if(m_eventLog==null) {
					string strAppName = AppDomain.CurrentDomain.FriendlyName;
					CreateZalnotorEventSource(strAppName);
					m_eventLog = new EventLog();
					m_eventLog.Source = strAppName;
				}
				return m_eventLog;
            }
		}

        /// <summary>
        /// Writes the message with a specified log type.
        /// </summary>
        /// <param name="logType"></param>
        /// <param name="str"></param>
        public static void Write( LogType logType, string str )
        {
            // A null str throws on Length and is swallowed here, so nothing is written.
            try
            {
                string msg = str;
                if (msg.Length > maxMessageSize)
                {
                    msg = msg.Substring(0, maxMessageSize);
                }
                // Info goes to the event log only in debug mode. Warning always goes there. Error
                // goes to the console when OutToConsole is set, and always to the event log.
                // Result always goes to the console, and to the event log with a "Result: " prefix
                // only in debug mode.
                switch( logType )
                {
                    case LogType.Info:
                        if( PSAConfig.DebugMode ) {
                            AppEventLog.WriteEntry(msg,EventLogEntryType.Information);
                        }
                        break;
                    case LogType.Warning:
                        AppEventLog.WriteEntry(msg,EventLogEntryType.Warning);
                        break;
                    case LogType.Error:
                        if( OutToConsole)
                            ConsoleWriteUT8Line(str);
                        AppEventLog.WriteEntry(msg,EventLogEntryType.Error);
                        break;
                    case LogType.Result:
                        ConsoleWriteUT8Line(str);
                        if( PSAConfig.DebugMode )
                            AppEventLog.WriteEntry("Result: " + msg,EventLogEntryType.Information);
                        break;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes the details of exception with a specified log type.
        /// </summary>
        /// <param name="logType"></param>
        /// <param name="str"></param>
        public static void Write( LogType logType, Exception ex )
        {
            try
            {
                // The event log gets ex.ToString(), with type, inner exceptions and stack trace.
                // The console gets only the messages, one tab-indented line per inner exception.
                // Example: outer "A" with inner "B" prints "A", then a tab and "B".
                string msg = ex.ToString();
                if (msg.Length > maxMessageSize)
                {
                    msg = msg.Substring(0, maxMessageSize);
                }
                switch( logType )
                {
                    case LogType.Info:
                        if( PSAConfig.DebugMode ) {
                            AppEventLog.WriteEntry(msg,EventLogEntryType.Information);
                        }
                        break;
                    case LogType.Warning:
                        AppEventLog.WriteEntry(msg,EventLogEntryType.Warning);
                        break;
                    case LogType.Error:
                        if( OutToConsole )
                        {
                            ConsoleWriteUT8Line(ex.Message);
                            for( Exception t = ex.InnerException; t != null; t = t.InnerException)
                            {
                                // The message is passed as an argument rather than as the format,
                                // so braces inside it are printed as they stand.
                                ConsoleWriteUT8Line("\t{0}", t.Message);
                            }
                        }
                        AppEventLog.WriteEntry(msg,EventLogEntryType.Error);
                        break;
                    case LogType.Result:
                        ConsoleWriteUT8Line(ex.Message);
                        for( Exception t = ex.InnerException; t != null; t = t.InnerException)
                        {
                            ConsoleWriteUT8Line("\t{0}", t.Message);
                        }
                        if( PSAConfig.DebugMode )
                            AppEventLog.WriteEntry("Result: " + msg,EventLogEntryType.Information);
                        break;
                }
            }
            catch
            {
            }
        }

        /// <summary>
        /// Writes the result message in console.
        /// </summary>
        /// <param name="str"></param>
        public static void Result( string str )
        {
            Write( LogType.Result, str );
        }

        // formated versions of above

        /// <summary>
        /// Writes the result message in console 
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        public static void Result( string format, object arg0 )
        {
            Result( string.Format( format, arg0 ));
        }

        /// <summary>
        /// Writes the result message in console
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        public static void Result( string format, object arg0, object arg1 )
        {
            Result( string.Format( format, arg0, arg1 ));
        }

        /// <summary>
        /// Writes the result message in console
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        /// <param name="arg2"></param>
        public static void Result( string format, object arg0, object arg1, object arg2 )
        {
            Result( string.Format( format, arg0, arg1, arg2 ));
        }

        /// <summary>
        /// Writes the result message in console
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg"></param>
        public static void Result( string format, params object[] arg )
        {
            Result( string.Format( format, arg ));
        }

        /// <summary>
        /// Writes the string using UTF8 encoding
        /// </summary>
        /// <param name="str"></param>
        public static void ConsoleWriteUT8( string str )
        { 
            try
            {
                UTF8Encoding enc = new UTF8Encoding();
                byte[] bStr = enc.GetBytes( str );
                using( Stream s = Console.OpenStandardOutput() )
                {
                    s.Write( bStr, 0, bStr.Length );
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Writes the string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        public static void ConsoleWriteUT8( string format, object arg0 )
        {
            ConsoleWriteUT8( string.Format( format, arg0 ));
        }
        /// <summary>
        /// Writes the string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        public static void ConsoleWriteUT8( string format, object arg0, object arg1 )
        {
            ConsoleWriteUT8( string.Format( format, arg0, arg1 ));
        }

        /// <summary>
        /// Writes the string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        /// <param name="arg2"></param>
        public static void ConsoleWriteUT8( string format, object arg0, object arg1, object arg2 )
        {
            ConsoleWriteUT8(string.Format(format, arg0, arg1, arg2));
        }

        /// <summary>
        /// Writes the string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg"></param>
        public static void ConsoleWriteUT8(string format, params object[] arg)
        {
            ConsoleWriteUT8(string.Format(format, arg));
        }

        /// <summary>
        /// Writes the line with \n symbol
        /// </summary>
        /// <param name="str"></param>
        public static void ConsoleWriteUT8Line( string str )
        {
            // The line ends with Console.Out.NewLine, the same terminator Console.WriteLine would
            // use.
            ConsoleWriteUT8( str + Console.Out.NewLine );
        }

        /// <summary>
        /// Writes a string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        public static void ConsoleWriteUT8Line( string format, object arg0 )
        {
            ConsoleWriteUT8Line( string.Format( format, arg0 ));
        }

        /// <summary>
        /// Writes a string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        public static void ConsoleWriteUT8Line( string format, object arg0, object arg1 )
        {
            ConsoleWriteUT8Line( string.Format( format, arg0, arg1 ));
        }

        /// <summary>
        /// Writes a string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg0"></param>
        /// <param name="arg1"></param>
        /// <param name="arg2"></param>
        public static void ConsoleWriteUT8Line( string format, object arg0, object arg1, object arg2 )
        {
            ConsoleWriteUT8Line( string.Format( format, arg0, arg1, arg2 ));
        }

        /// <summary>
        /// Writes a string using UTF8 encoding
        /// </summary>
        /// <param name="format"></param>
        /// <param name="arg"></param>
        public static void ConsoleWriteUT8Line( string format, params object[] arg )
        {
            ConsoleWriteUT8Line( string.Format( format, arg ));
        }

        /// <summary>
        /// On by default. It only affects Error, since Result always writes to the console.
        /// </summary>
        protected static bool m_outToConsole = true;
        protected static EventLog m_eventLog = null;
	}
}
