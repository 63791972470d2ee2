using System;
using System.Collections.Generic;

namespace ForeignMigratorCore.Logger
{
    [Serializable]
    public class ErrorEventArgs : EventArgs
    {
        private readonly Exception m_error;

        public ErrorEventArgs(Exception error)
        {
            m_error = error;
        }

        public Exception Error
        {
            get { return m_error; }
        }

        /// <summary>
        /// Set by a handler that has dealt with the error, so it is not thrown.
        /// </summary>
        public bool Canceled { get; set; }
    }

    public delegate void ErrorEventHandler(object userData, ErrorEventArgs args);

    /// <summary>
    /// The migrator's logger: entries go to every writer added; errors registered during a session
    /// are handed to the OnError handlers when the session's owner processes them.
    /// </summary>
    public static class Logger
    {
        private static readonly List<AbstractLogWriter> m_writers = new List<AbstractLogWriter>();
        private static readonly List<Exception> m_errors = new List<Exception>();
        private static readonly List<Exception> m_warnings = new List<Exception>();

        public static event ErrorEventHandler OnError;
        public static event ErrorEventHandler OnWarning;

        /// <summary>
        /// Adds the writer unless one of its name is there already; returns the writer that stays.
        /// </summary>
        public static AbstractLogWriter AddLogWriter(AbstractLogWriter writer)
        {
            if (writer == null)
                throw new ArgumentNullException("writer");

            lock (m_writers)
            {
                AbstractLogWriter existing = GetLogWriter(writer.Name);
                if (existing != null)
                    return existing;
                m_writers.Add(writer);
                return writer;
            }
        }

        public static AbstractLogWriter GetLogWriter(string name)
        {
            lock (m_writers)
            {
                return m_writers.Find(w => w.Name == name);
            }
        }

        /// <summary>
        /// A writer that fails is skipped, so logging never breaks the caller.
        /// </summary>
        private static void log(LogLevel level, string message, string details)
        {
            DateTime now = DateTime.Now;
            lock (m_writers)
            {
                foreach (AbstractLogWriter writer in m_writers)
                {
                    try
                    {
                        writer.WriteLog(level, now, message, details);
                    }
                    catch (Exception)
                    {
                    }
                }
            }
        }

        public static void Debug(string message) { log(LogLevel.Debug, message, null); }
        public static void Debug(string message, string details) { log(LogLevel.Debug, message, details); }
        public static void Info(string message) { log(LogLevel.Info, message, null); }
        public static void Info(string message, string details) { log(LogLevel.Info, message, details); }
        public static void Warning(string message) { log(LogLevel.Warning, message, null); }
        public static void Warning(string message, string details) { log(LogLevel.Warning, message, details); }
        public static void Error(string message) { log(LogLevel.Error, message, null); }
        public static void Error(string message, string details) { log(LogLevel.Error, message, details); }
        public static void Error(string message, Exception error) { log(LogLevel.Error, message, error.ToString()); }
        public static void Admin(string message) { log(LogLevel.Admin, message, null); }
        public static void Admin(string message, string details) { log(LogLevel.Admin, message, details); }

        /// <summary>
        /// An error that the caller goes on after: logged as a warning.
        /// </summary>
        public static void IgnoreError(string description, Exception e)
        {
            Warning(string.Format("Exception ignored: {0}", description), e == null ? null : e.ToString());
        }

        public static void IgnoreError(Exception e)
        {
            IgnoreError(e == null ? string.Empty : e.Message, e);
        }

        public static void RegisterError(Exception e)
        {
            lock (m_errors)
                m_errors.Add(e);
        }

        /// <summary>
        /// Hands each registered error to the OnError handlers; the first one that no handler
        /// cancels is thrown.
        /// </summary>
        public static void ProcessRegisteredErrors()
        {
            processRegistered(OnError, m_errors);
        }

        public static void ProcessRegisteredWarnings()
        {
            processRegistered(OnWarning, m_warnings);
        }

        /// <summary>
        /// Ends the session: its registered errors and warnings are dropped, so the next starts
        /// with none.
        /// </summary>
        public static void CloseSession()
        {
            lock (m_errors)
                m_errors.Clear();
            lock (m_warnings)
                m_warnings.Clear();
        }

        private static void processRegistered(ErrorEventHandler handlers, List<Exception> registered)
        {
            Exception[] list;
            lock (registered)
                list = registered.ToArray();

            foreach (Exception e in list)
            {
                ErrorEventArgs args = new ErrorEventArgs(e);
                if (handlers != null)
                {
                    foreach (ErrorEventHandler handler in handlers.GetInvocationList())
                    {
                        handler(null, args);
                        if (args.Canceled)
                            break;
                    }
                }
                if (!args.Canceled)
                    throw e;
            }
        }
    }
}
