/*
 * Entries reach these writers through AbstractLogWriter.WriteLog. It calls enableWrite, and only
 * if that accepts the level does it call physicalWrite, which asks createMessage for the text and
 * appends it to the file. The trace and XML writers take every level but Admin, and the admin
 * writer takes only Admin, so adding both writers splits each entry to exactly one file.
 */
using System;
using System.Diagnostics;
using System.Globalization;
using System.IO;
using System.Security;

namespace ForeignMigratorCore.Logger
{
    /// <summary>
    /// Appends each entry to a file as one line; the file is opened and closed for every entry,
    /// shared for reading and writing, so other processes may read or rotate it.
    /// </summary>
    public abstract class FileLogWriter : AbstractLogWriter
    {
        private readonly string m_fileName;
        private readonly int m_processId;

        protected FileLogWriter(string name, string fileName)
            : base(name)
        {
            m_fileName = fileName;
            m_processId = Process.GetCurrentProcess().Id;
            // GetFullPath runs first because a bare name such as "trace.log" would give an empty
            // directory name, and Directory.CreateDirectory throws on an empty string.
            string directory = Path.GetDirectoryName(Path.GetFullPath(fileName));
            // The folder is made once, when the writer is built, so physicalWrite assumes it still
            // exists.
            if (!Directory.Exists(directory))
                Directory.CreateDirectory(directory);
        }

        public string LogPath
        {
            get { return m_fileName; }
        }

        protected int ProcessId
        {
            get { return m_processId; }
        }

        protected abstract string createMessage(LogLevel level, DateTime date, string message, string details);

        protected override void physicalWrite(LogLevel level, DateTime date, string message, string details)
        {
            string line = createMessage(level, date, message, details);
            // FileMode.Append creates a missing file. FileShare.ReadWrite lets other handles keep
            // the file open meanwhile, and disposing the writer closes the stream, so no handle
            // outlives one entry.
            using (StreamWriter writer = new StreamWriter(new FileStream(m_fileName, FileMode.Append, FileAccess.Write, FileShare.ReadWrite)))
            {
                writer.WriteLine(line);
            }
        }

        protected static string oneLine(string text)
        {
            // "\r\n" is replaced before the single characters so a Windows break becomes one
            // space, not two: "a\r\nb" gives "a b".
            return text.Replace("\r\n", " ").Replace('\n', ' ').Replace('\r', ' ');
        }
    }

    /// <summary>
    /// The trace log: every level but Admin, as "[date|pid] Level: message ( details )".
    /// </summary>
    public class TraceFileLogWriter : FileLogWriter
    {
        public TraceFileLogWriter(string name, string fileName)
            : base(name, fileName)
        {
        }

        protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return level != LogLevel.Admin;
        }

        protected override string createMessage(LogLevel level, DateTime date, string message, string details)
        {
            // The invariant culture keeps the timestamp the same on every machine, with
            // milliseconds, and a null message is written as empty text.
            string line = string.Format("[{0}|{1}] {2}: {3}", date.ToString("yyyy-MM-dd HH:mm:ss.fff", CultureInfo.InvariantCulture),
                ProcessId, level, oneLine(message ?? string.Empty));
            // Details are added in parentheses only when present, so "( )" never appears empty.
            return string.IsNullOrEmpty(details) ? line : string.Format("{0} ( {1} )", line, oneLine(details));
        }
    }

    /// <summary>
    /// The administrator's log: Admin entries only, as "date : message ( details )".
    /// </summary>
    public class AdminFileLogWriter : FileLogWriter
    {
        public AdminFileLogWriter(string name, string fileName)
            : base(name, fileName)
        {
        }

        protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return level == LogLevel.Admin;
        }

        protected override string createMessage(LogLevel level, DateTime date, string message, string details)
        {
            // Invariant "G" gives month/day/year and time to the second, not the local culture's
            // order.
            string line = string.Format("{0} : {1}", date.ToString("G", CultureInfo.InvariantCulture), oneLine(message ?? string.Empty));
            return string.IsNullOrEmpty(details) ? line : string.Format("{0} ( {1} )", line, oneLine(details));
        }
    }

    /// <summary>
    /// The trace log as XML: one &lt;Entry&gt; element an entry (an XML fragment, read with
    /// ConformanceLevel.Fragment), every level but Admin.
    /// </summary>
    public class TraceXmlFileLogWriter : FileLogWriter
    {
        public TraceXmlFileLogWriter(string name, string fileName)
            : base(name, fileName)
        {
        }

        protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
        {
            return level != LogLevel.Admin;
        }

        protected override string createMessage(LogLevel level, DateTime date, string message, string details)
        {
            // The message is flattened to one line, but the details are only escaped, so an entry
            // with multi-line details spans several file lines. Escape turns <, >, &, quotes and
            // apostrophes into entities.
            return string.Format("<Entry Level=\"{0}\" Date=\"{1}\" Process=\"{2}\"><Message>{3}</Message><Details>{4}</Details></Entry>",
                level, date.ToString("o", CultureInfo.InvariantCulture), ProcessId,
                SecurityElement.Escape(oneLine(message ?? string.Empty)), SecurityElement.Escape(details ?? string.Empty));
        }
    }
}
