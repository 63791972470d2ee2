using System;
using System.Collections.Generic;

namespace ForeignMigratorCore.Logger
{
    /// <summary>
    /// One log entry; serializable, so the scout hands it to the migration manager.
    /// </summary>
    [Serializable]
    public class LogData
    {
        private readonly LogLevel m_level;
        private readonly DateTime m_date;
        private readonly string m_message;
        private readonly string m_details;

        public LogData(LogLevel level, string message, string details, DateTime date)
        {
            m_level = level;
            m_message = message;
            m_details = details;
            m_date = date;
        }

        public LogLevel Level
        {
            get { return m_level; }
        }

        public DateTime Date
        {
            get { return m_date; }
        }

        public string Message
        {
            get { return m_message; }
        }

        public string DetailMessage
        {
            get { return m_details; }
        }
    }

    public abstract class AbstractLogWriter
    {
        private readonly string m_name;

        protected AbstractLogWriter(string name)
        {
            m_name = name;
        }

        public string Name
        {
            get { return m_name; }
        }

        /// <summary>
        /// Writes the entry when the writer's filter takes its level.
        /// </summary>
        public void WriteLog(LogLevel level, DateTime date, string message, string details)
        {
            if (enableWrite(level, date, message, details))
                physicalWrite(level, date, message, details);
        }

        protected abstract void physicalWrite(LogLevel level, DateTime date, string message, string details);

        protected virtual bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return true;
        }
    }

    /// <summary>
    /// Keeps the entries in memory until they are extracted.
    /// </summary>
    public abstract class MemoryLogWriter : AbstractLogWriter
    {
        private readonly List<LogData> m_entries = new List<LogData>();

        protected MemoryLogWriter(string name)
            : base(name)
        {
        }

        /// <summary>
        /// Returns the entries kept so far, oldest first, and forgets them.
        /// </summary>
        public LogData[] ExtractAll()
        {
            lock (m_entries)
            {
                LogData[] entries = m_entries.ToArray();
                m_entries.Clear();
                return entries;
            }
        }

        protected override void physicalWrite(LogLevel level, DateTime date, string message, string details)
        {
            lock (m_entries)
            {
                m_entries.Add(new LogData(level, message, details, date));
            }
        }
    }

    /// <summary>
    /// The trace log: every level but Admin.
    /// </summary>
    public class TraceMemoryLogWriter : MemoryLogWriter
    {
        public TraceMemoryLogWriter(string name)
            : base(name)
        {
        }

        protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return level != LogLevel.Admin;
        }
    }

    /// <summary>
    /// The administrator's log: Admin entries only.
    /// </summary>
    public class AdminMemoryLogWriter : MemoryLogWriter
    {
        public AdminMemoryLogWriter(string name)
            : base(name)
        {
        }

        protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return level == LogLevel.Admin;
        }
    }
}
