using System;
using System.Collections;
using System.Diagnostics;
using System.Globalization;
using System.Threading;
using System.Reflection;
using System.Text;

namespace ixvarel.Logger
{
	//============================================================
#region ErrorEventHandler and ErrorEventArgs
	//------------------------------------------------------------

	#region ErrorEventArgs

	[Serializable()]
	public class ErrorEventArgs : EventArgs
	{
		private Exception m_error = null;
		private bool m_canceled = false;

		public Exception Error
		{
			get { return m_error; }
		}

		/// <summary>
		/// A handler sets this to true to mark the exception as handled. EventProcessor.Process
		/// then skips the remaining handlers, and the caller does not rethrow.
		/// </summary>
		public bool Canceled
		{
			get { return m_canceled; }
			set { m_canceled = value; }
		}

		public ErrorEventArgs(Exception error)
		{
			m_error = error;
		}

	} // class ErrorEventArgs


	#endregion ErrorEventArgs



	#endregion ErrorEventHandler and ErrorEventArgs

	//============================================================
#region AbstractLogWriter
	//------------------------------------------------------------

	public abstract class AbstractLogWriter
	{
		private readonly string m_name = null;
		public string Name
		{
			get { return m_name; }
		}

		public AbstractLogWriter(string name)
		{
			m_name = name;
		}

		/// <summary>
		/// Keeps the timestamp stored in the LogData rather than stamping the current time, so
		/// entries replayed from a memory writer keep their original time.
		/// </summary>
		public void WriteLog(LogData logData)
		{
			this.WriteLog(logData.Level,
						logData.Date,
						logData.Message,
						logData.DetailMessage);
		}

		/// <summary>
		/// Stamps the entry with DateTime.Now (local time).
		/// </summary>
		public void WriteLog(LogLevel level, string message, string details)
		{
			this.WriteLog(level, DateTime.Now, message, details);
		}

		/// <summary>
		/// Every WriteLog overload ends here: the entry reaches physicalWrite only if enableWrite
		/// accepts it.
		/// </summary>
		public void WriteLog(LogLevel level, DateTime dateTime, string message, string details)
		{
			if (this.enableWrite(level, dateTime, message, details))
			{
				this.physicalWrite(level, dateTime, message, details);
			}
		}

		protected abstract void physicalWrite(LogLevel level, DateTime date, string message, string details);

		/// <summary>
		/// The default accepts every entry. The Trace and Admin subclasses override it so that each
		/// writer takes only part of the levels.
		/// </summary>
		protected virtual bool enableWrite(LogLevel level, DateTime date, string message, string details)
		{
			return true;
		}
	}

	#endregion AbstractLogWriter

	//============================================================
#region FileLogWriter
	//------------------------------------------------------------

	public abstract class FileLogWriter : AbstractLogWriter
	{
		private string m_fileName = null;
		private string m_processId = null;

		public FileLogWriter(string name, string fileName)
			: base(name)
		{
			m_fileName = fileName;
			// The process id is read once and printed in every line by createMessage, so lines
			// from several processes appending to one file can be told apart.
			m_processId = Process.GetCurrentProcess().Id.ToString();

			// Creates the log file's parent directory if it does not exist yet, so the first write
			// does not fail on a missing path.
			if (!System.IO.Directory.Exists(System.IO.Path.GetDirectoryName(fileName)))
			{
				ixvarel.FileUtils.CreateDirectory(
					System.IO.Path.GetDirectoryName(fileName));
			}
		}

		public string LogPath
		{
			get { return m_fileName; }
		}

		/// <summary>
		/// Opens the file for appending, making up to 5 attempts. After each IOException it waits
		/// 15 ms, about 75 ms in all. If every attempt fails, it returns StreamWriter.Null, which
		/// discards what is written, so the entry is lost without an error.
		/// </summary>
		private System.IO.StreamWriter GetWriter()
		{
			String fileName = m_fileName;
			int tries = 0;

			while (tries < 5)
			{
				try
				{
					if (!System.IO.File.Exists(fileName))
					{
						// Creates an empty file and sets its creation time equal to its last write
						// time, so both timestamps of a new log file agree.
						System.IO.File.Create(fileName).Close();
						System.IO.FileInfo fi = new System.IO.FileInfo(fileName);
						fi.CreationTime = fi.LastWriteTime;
					}

					// FileShare.ReadWrite lets other writers and readers keep the same file open
					// while this stream appends.
					return new System.IO.StreamWriter(new System.IO.FileStream(fileName,
						System.IO.FileMode.Append, System.IO.FileAccess.Write, System.IO.FileShare.ReadWrite));
				}
				catch (System.IO.IOException)
				{
					System.Threading.Thread.Sleep(15);
					tries++;
				}
			}

			return System.IO.StreamWriter.Null;
		}

		protected virtual string createMessage(LogLevel level, DateTime date, string message, string details)
		{
			// Argument order differs from placeholder order. For level Warning, message "disk low"
			// and process id 1234, the result is "[yyyy-MM-dd HH:mm:ss.fff|1234] Warning: disk
			// low", with the invariant-culture timestamp filled in.
			string format = "[{1}|{3}] {0}: {2}";

			string logMessage = string.Format(
				format,
				level.ToString(),
				date.ToString("yyyy-MM-dd HH:mm:ss.fff", DateTimeFormatInfo.InvariantInfo),
				message,
				this.m_processId);

			// Newlines become spaces only when details are present. With details "a" + NewLine +
			// "b", the line ends " ( a b )". A message without details keeps its own newlines.
			if (details != null && details != string.Empty)
			{
				logMessage = string.Format("{0} ( {1} )", 
					logMessage.Replace(System.Environment.NewLine, " "), 
					details.Replace(System.Environment.NewLine, " "));
			}

			return logMessage;
		}

		protected override void physicalWrite(
			LogLevel level,
			DateTime date,
			string message,
			string details)
		{
			message = createMessage(level, date, message, details);

			// The file is opened, written, flushed and closed for each entry, so no handle is held
			// between calls.
			using (System.IO.StreamWriter writer = GetWriter())
			{
				writer.WriteLine(message);
				writer.Flush();
			}
		}
	}

	#endregion FileLogWriter



	//============================================================
#region TraceFileLogWriter
	//------------------------------------------------------------


	public class TraceFileLogWriter : FileLogWriter
	{
		public TraceFileLogWriter(string name, string fileName)
		: base(name, fileName)
		{ ; }


		protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
		{
			// Accepts every level except Admin, which is exactly the complement of
			// AdminFileLogWriter.
			return level != LogLevel.Admin;
		}
	}
	//------------------------------------------------------------

#endregion TraceFileLogWriter

	//============================================================
#region AdminFileLogWriter
	//------------------------------------------------------------

	public class AdminFileLogWriter : FileLogWriter
	{
		public AdminFileLogWriter(string name, string fileName)
		: base(name, fileName)
		{ ; }

		protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
		{
			return level == LogLevel.Admin;
		}

		protected override string createMessage(LogLevel level, DateTime date, string message, string details)
		{
			// Admin lines carry neither the level nor the process id. The invariant "G" pattern
			// gives "MM/dd/yyyy HH:mm:ss : message".
			string logMessage = string.Format("{0} : {1}",
				date.ToString("G", DateTimeFormatInfo.InvariantInfo),
				message);

			if (details != null && details != string.Empty)
			{
				logMessage = string.Format("{0} ( {1} )",
					logMessage.Replace(System.Environment.NewLine, " "),
					details.Replace(System.Environment.NewLine, " "));
			}

			return logMessage;
		}
	}


	#endregion AdminFileLogWriter

	//============================================================
#region LogData
	//------------------------------------------------------------

	[Serializable()]
	public class LogData
	{
		private LogLevel m_level;
		private DateTime m_date;
		private string m_message = null;
		private string m_details = null;

		public LogLevel Level
		{
			get { return m_level; }
		}

		public string Message
		{
			get { return m_message; }
		}

		public string DetailMessage
		{
			get { return m_details; }
		}

		public DateTime Date
		{
			get { return m_date; }
		}

		public LogData(
			LogLevel level,
			string message,
			string details,
			DateTime date)
		{
			m_level = level;
			m_message = message;
			m_details = details;
			m_date = date;
		}

		/// <summary>
		/// Unlike the writers, this uses the "F" pattern of the current culture, so the text
		/// depends on the machine's culture.
		/// </summary>
		public override string ToString()
		{
			return string.Format(
						"Date: {0}; Level: {1}; Message: {2}; Details: {3}",
						m_date.ToString("F"),
						m_level.ToString(),
						m_message,
						m_details);
		}

	}

	//------------------------------------------------------------
	#endregion LogData

	//============================================================
	#region Logger

	public class Logger
	{
		//============================================================
		#region Session
		//------------------------------------------------------------
		class Session : IDisposable
		{
			/// <summary>
			/// The three lists are created on first access through their properties. CopyTo and the
			/// cleanup methods read the fields directly, so a list never touched is skipped rather
			/// than created.
			/// </summary>
			private IList m_errors	= null;
			private IList m_warnings= null;
			private IList m_infos	= null;
			public IList Errors
			{
				get
				{
					if (m_errors == null)
						m_errors = new ArrayList();
					return m_errors;
				}
			}
			public IList Warnings
			{
				get
				{
					if (m_warnings == null)
						m_warnings = new ArrayList();
					return m_warnings;
				}
			}
			public IList Infos
			{
				get
				{
					if (m_infos == null)
						m_infos = new ArrayList();
					return m_infos;
				}
			}

			/// <summary>
			/// These are the backing delegates for Logger's OnError, OnWarning and OnInfo event
			/// accessors.
			/// </summary>
			public ErrorEventHandler	m_ErrorHandler		= null;
			public ErrorEventHandler	m_WarningHandler	= null;
			public ErrorEventHandler	m_InfoHandler		= null;

			/// <summary>
			/// Appends this session's collected exceptions after whatever the target already holds,
			/// keeping their order.
			/// </summary>
			public void CopyTo(Session session)
			{
				if (this.m_errors != null)
					foreach (Exception e in this.m_errors)
						session.Errors.Add(e);

				if (this.m_warnings != null)
					foreach (Exception w in this.m_warnings)
						session.Warnings.Add(w);

				if (this.m_infos != null)
					foreach (Exception i in this.m_infos)
						session.Infos.Add(i);
			}


			//------------------------------------------------------------
			#region IDisposable Members

			public void Dispose()
			{
				// Detaching the handlers means a closed session's subscribers are no longer
				// referenced by it. The error and warning lists are then emptied.
				cleanupErrorHandler();
				cleanupWarningHandler();

				cleanupErrors();
				cleanupWarnings();

				GC.SuppressFinalize(this);
			}

			#endregion IDisposable Members

			private void cleanupErrors()
			{
				if (this.m_errors != null)
				{
					this.m_errors.Clear();
					this.m_errors = null;
				}
			}

			private void cleanupWarnings()
			{
				if (this.m_warnings != null)
				{
					this.m_warnings.Clear();
					this.m_warnings = null;
				}
			}

			private void cleanupErrorHandler()
			{
				if (this.m_ErrorHandler != null)
				{
					// Removes each delegate of the invocation list one by one, then nulls the
					// field.
					foreach (System.Delegate d in this.m_ErrorHandler.GetInvocationList())
					{
						ErrorEventHandler handler = d as ErrorEventHandler;
						this.m_ErrorHandler -= handler;
					}

					this.m_ErrorHandler = null;
				}
			}

			private void cleanupWarningHandler()
			{
				if (this.m_WarningHandler != null)
				{
					foreach (System.Delegate d in this.m_WarningHandler.GetInvocationList())
					{
						ErrorEventHandler handler = d as ErrorEventHandler;
						this.m_WarningHandler -= handler;
					}

					this.m_WarningHandler = null;
				}
			}

			private void cleanupInfoHandler()
			{
				if (this.m_InfoHandler != null)
				{
					foreach (System.Delegate d in this.m_InfoHandler.GetInvocationList())
					{
						ErrorEventHandler handler = d as ErrorEventHandler;
						this.m_InfoHandler -= handler;
					}

					this.m_InfoHandler = null;
				}
			}

		} // end class Session

		//------------------------------------------------------------
		#endregion Session

		//============================================================
		#region SessionList
		//------------------------------------------------------------
		class SessionList
		{
			/// <summary>
			/// The root session's fixed id. The static constructor opens it first, so the stack is
			/// never empty.
			/// </summary>
			private static readonly Guid m_rootSessionId	= new Guid("{603B4DAC-3519-41ea-8EDB-C0ACB494BF1E}");
			/// <summary>
			/// Starts as Guid.Empty and is replaced by the root id when the static constructor
			/// runs.
			/// </summary>
			private static Guid m_currentSessionId			= new Guid();
			private static IList m_sessionList				= null;
			/// <summary>
			/// m_sessions maps id to Session. m_sessionList keeps the ids in opening order and
			/// serves as the stack whose last element is current.
			/// </summary>
			private static Hashtable m_sessions				= new Hashtable();

			/// <summary>
			/// One current session for the whole process, not one per thread.
			/// </summary>
			public static Session CurrentSession
			{
				get { return getSession(m_currentSessionId); }
			}

			static SessionList()
			{
				m_sessionList = new ArrayList();
				openSession(m_rootSessionId);
			}

			public static void OpenSession()
			{
				openSession(Guid.NewGuid());
			}

			/// <summary>
			/// Pops the top session and makes the previous one current. It then copies the popped
			/// session's errors, warnings and infos into the new current session and disposes the
			/// popped one.
			/// </summary>
			public static void CloseSession()
			{
				lock (typeof(SessionList))
				{
					// The root session is never closed, so an extra CloseSession is a no-op.
					if (m_sessionList.Count == 1)
						return;

					// Must be read before m_currentSessionId changes, because
					// Logger.currentSession resolves through that id.
					Session currentSession = Logger.currentSession;
					m_sessions.Remove(m_currentSessionId);
					m_sessionList.RemoveAt(m_sessionList.Count - 1);

					m_currentSessionId = (Guid)m_sessionList[m_sessionList.Count - 1];

					// By now the id points to the parent, so Logger.currentSession here is the
					// parent receiving the copies.
					currentSession.CopyTo(Logger.currentSession);
					currentSession.Dispose();
				}
			}

			private static void openSession(Guid sessionId)
			{
				lock (typeof(SessionList))
				{
					// Hashtable.Add throws on an existing key. Ids come from Guid.NewGuid, apart
					// from the single root id.
					m_sessions.Add(sessionId, new Session());
					m_sessionList.Add(sessionId);
					m_currentSessionId = sessionId;
				}
			}

			private static Session getSession(Guid sessionId)
			{
				lock (m_sessions)
				{
					return (Session)m_sessions[sessionId];
				}
			}
		}

		//------------------------------------------------------------
		#endregion SessionList

		//============================================================
		#region EventProcessor
		//------------------------------------------------------------

		class EventProcessor
		{
			/// <summary>
			/// Returns true only if some handler sets Canceled. It returns false when there is no
			/// handler, or when every handler ran or threw without canceling.
			/// </summary>
			public static bool Process(ErrorEventHandler eventHandler, Exception ex, object userData)
			{
				if (eventHandler == null)
					return false;

				ErrorEventArgs args = new ErrorEventArgs(ex);

				foreach(System.Delegate d in eventHandler.GetInvocationList())
				{
					ErrorEventHandler handler = d as ErrorEventHandler;

					try
					{
						// All handlers share one ErrorEventArgs, so a Canceled flag set by one
						// handler is seen at once. An exception thrown by a handler is swallowed,
						// and the next handler is tried.
						handler(userData, args);
						if (args.Canceled)
							return true;
					}
					catch { ; }
				}
				return false;
			}

			public static void Register(IList eventList, Exception ex)
			{
				eventList.Add(ex);
			}

			/// <summary>
			/// Replays the stored exceptions in order and throws the first one no handler cancels,
			/// so later entries are not processed. The list is not cleared here; ResetRegistred
			/// does that.
			/// </summary>
			public static void ProcessRegistered(ErrorEventHandler eventHandler, IList eventList, object userData)
			{
				foreach (Exception e in eventList)
				{
					if (!EventProcessor.Process(eventHandler, e, userData)) throw e;
				}
			}

			public static void ResetRegistred(IList eventlist)
			{
				eventlist.Clear();
			}

		}

	

	//------------------------------------------------------------
	#endregion EventProcessor

		public Logger()
		{
		}

		//============================================================
		#region Events
		//------------------------------------------------------------
		
		public static event ErrorEventHandler OnError
		{
			// A handler joins the session that is current at subscription time. CloseSession on
			// that session detaches it, and from then on the parent's handlers apply.
			add { currentSession.m_ErrorHandler += value; }
			remove { currentSession.m_ErrorHandler -= value; }
		}

		public static event ErrorEventHandler OnWarning
		{
			add { currentSession.m_WarningHandler += value; }
			remove { currentSession.m_WarningHandler -= value; }
		}

		public static event ErrorEventHandler OnInfo
		{
			add { currentSession.m_InfoHandler += value; }
			remove { currentSession.m_InfoHandler -= value; }
		}

		//------------------------------------------------------------
		#endregion Events

		//============================================================
		#region Logger's properties
		//------------------------------------------------------------
		private static IList m_writers;

		static Logger()
		{
			m_writers = new ArrayList();
		}

		#region Logwriters store
		//------------------------------------------------------------

		public static AbstractLogWriter AddLogWriter(AbstractLogWriter writer)
		{
			if (writer == null)
			    throw new ArgumentNullException("writer");

			AbstractLogWriter logWriter;
			Type newType;

			// Returns an existing writer with the same name, or else one of the same exact runtime
			// type, instead of adding the argument. So at most one writer per concrete type is
			// kept, and callers must use the returned instance.
			lock (m_writers)
			{
				logWriter = GetLogWriter(writer.Name);
				if (logWriter != null)
					return logWriter;

				newType = writer.GetType();

				foreach (AbstractLogWriter logwriter in m_writers)
					if (logwriter.GetType() == newType)
						return logwriter;

				m_writers.Add(writer);
				logWriter = writer;
			}
			return logWriter;
		}

		/// <summary>
		/// Matches the exact runtime type only; subclasses of logWriterType are not included. A
		/// null type yields an empty array.
		/// </summary>
		public static AbstractLogWriter[] GetLogWriters(Type logWriterType)
		{
			if (logWriterType == null)
				return new AbstractLogWriter[0];

			ArrayList writerList;
			AbstractLogWriter[] logWriters;

			lock (m_writers)
			{
				writerList = new ArrayList();
				foreach (AbstractLogWriter logWriter in m_writers)
				{
					if (logWriter.GetType().Equals(logWriterType))
						writerList.Add(logWriter);
				}

				logWriters = (AbstractLogWriter[])writerList.ToArray(typeof(AbstractLogWriter));
			}

			return logWriters;
		}

		public static AbstractLogWriter GetLogWriter(string name)
		{
			// The lock is re-entrant, which lets AddLogWriter call this while already holding
			// m_writers. Name comparison is ordinal and case-sensitive.
			lock (m_writers)
			{
				foreach (AbstractLogWriter writer in m_writers)
				{
					if (writer.Name == name)
						return writer;
				}
				return null;
			}
		}

		public static void RemoveLogWriter(Type logWriterType)
		{
			if (logWriterType == null)
				return;

			lock (m_writers)
			{
				// Scans from the end and removes only the most recently added writer of that exact
				// type, then stops.
				for (int i = m_writers.Count - 1; i >= 0; i--)
				{
					if (m_writers[i].GetType() == logWriterType)
					{
						m_writers.RemoveAt(i);
						return;
					}
				}
			}
		}
		
		//------------------------------------------------------------
		#endregion Logwriters store

		private static Session currentSession
		{
			get { return SessionList.CurrentSession; }
		}
		//------------------------------------------------------------
		#endregion Logger's propreties

		//============================================================
		#region inner error handlers
		//------------------------------------------------------------
		[Obsolete]
		private static string GetExceptionMessage(Exception ex)
		{
			// Unwraps TargetInvocationException to its inner exception. Then it lists the messages
			// down the inner chain: outer "A" with inner "B" gives "A", "Additional error
			// information:", "B", each followed by a newline.
			if( ex is TargetInvocationException && ex.InnerException != null)
				return GetExceptionMessage(ex.InnerException);

			StringBuilder str = new StringBuilder(300);
			str.Append(ex.Message);
			str.Append(Environment.NewLine);
			if( ex.InnerException != null )
			{
				str.Append("Additional error information:");
				str.Append(Environment.NewLine);
				do
				{
					ex = ex.InnerException;
					str.Append(ex.Message);
					str.Append(Environment.NewLine);
				}
				while(ex.InnerException != null);
			}

			return str.ToString();
		}
		//------------------------------------------------------------
		#endregion inner error handlers

		//============================================================
		#region Logger's error handlers
		//------------------------------------------------------------
		public static void OpenSession()
		{
			SessionList.OpenSession();
		}

		public static void CloseSession()
		{
			SessionList.CloseSession();
		}

		/// <summary>
		/// If no OnError handler of the current session cancels, the same exception object is
		/// thrown back to the caller.
		/// </summary>
		public static void ProcessError(Exception ex)
		{
			if (!EventProcessor.Process(currentSession.m_ErrorHandler, ex, null))
			{
				throw ex;
			}
		}

		/// <summary>
		/// Only stores the exception in the current session. Handlers see it when
		/// ProcessRegisteredErrors runs, or in the parent session's list after CloseSession.
		/// </summary>
		public static void RegisterError(Exception ex)
		{
			EventProcessor.Register(currentSession.Errors, ex);
		}

		public static void ProcessRegisteredErrors()
		{
			EventProcessor.ProcessRegistered(currentSession.m_ErrorHandler, currentSession.Errors, null);
		}

		public static void ProcessRegisteredErrors(object userData)
		{
			EventProcessor.ProcessRegistered(currentSession.m_ErrorHandler, currentSession.Errors, userData);
		}

		public static void ResetRegistredErrors()
		{
			EventProcessor.ResetRegistred(currentSession.Errors);
		}

		public static void ProcessWarning(Exception ex)
		{
			if (!EventProcessor.Process(currentSession.m_WarningHandler, ex, null))
			{
				throw ex;
			}
		}

		public static void RegisterWarning(Exception ex)
		{
			EventProcessor.Register(currentSession.Warnings, ex);
		}

		public static void ProcessRegisteredWarnings()
		{
			EventProcessor.ProcessRegistered(currentSession.m_WarningHandler, currentSession.Warnings, null);
		}

		public static void ProcessRegisteredWarnings(object userData)
		{
			EventProcessor.ProcessRegistered(currentSession.m_WarningHandler, currentSession.Warnings, userData);
		}

		public static void ResetRegistredWarnings()
		{
			EventProcessor.ResetRegistred(currentSession.Warnings);
		}

		public static void RegisterInfo(Exception ex)
		{
			EventProcessor.Register(currentSession.Infos, ex);
		}

		public static void ProcessRegisteredInfos(object userData)
		{
			EventProcessor.ProcessRegistered(currentSession.m_WarningHandler, currentSession.Infos, userData);
		}

		public static void ResetRegistredInfos()
		{
			EventProcessor.ResetRegistred(currentSession.Infos);
		}

		//------------------------------------------------------------
		#endregion Logger's error handlers

		//============================================================
		#region Main logging method
		//------------------------------------------------------------
		public static void Log(LogLevel level, string message, string details)
		{
			// Holding m_writers for the whole loop serializes all logging and keeps
			// AddLogWriter/RemoveLogWriter from changing the list mid-iteration.
			lock (m_writers)
			{
				foreach (AbstractLogWriter writer in m_writers)
				{
					try
					{
						// A writer that throws is skipped so the remaining writers still receive
						// the entry.
						writer.WriteLog(level, message, details);
					}
					catch (Exception)
					{
						//Ignore exception
					}
				}
			}
		}

		public static void Log(LogData logData)
		{
			lock (m_writers)
			{
				foreach (AbstractLogWriter writer in m_writers)
				{
					try
					{
						writer.WriteLog(logData);
					}
					catch (Exception)
					{
						//Ignore exception
					}
				}
			}
		}
		//------------------------------------------------------------
		#endregion Main logging method

		//============================================================
		#region Extra Logging Methods
		public static void IgnoreError(string description, Exception ex)
		{
			// Logs at Warning level. The message carries ex.ToString() and the details carry the
			// chain of messages from GetExceptionMessage.
			if (ex != null)
				Logger.Warning(
					string.Format("Exception ignored: {0} ( {1} )",
						description,
						ex.ToString()),
					GetExceptionMessage(ex));
			else
				Logger.Warning(
					string.Format("Exception ignored: {0}", description),
					null);

		}

		public static void IgnoreError(Exception ex)
		{
			IgnoreError(string.Empty, ex);
		}

		public static void Trace(string message, string details)
		{
			Logger.Log(LogLevel.Trace, message, details);
		}

		public static void Debug(string message, string details)
		{
			Logger.Log(LogLevel.Debug, message, details);
		}

		public static void Debug(string message)
		{
			Debug(message, null);
		}

		public static void Info(string message, string details)
		{
			Logger.Log(LogLevel.Info, message, details);
		}

		public static void Info(string message)
		{
			Info(message, null);
		}

		public static void Warning(string message, string details)
		{
			Logger.Log(LogLevel.Warning, message, details);
		}

		public static void Warning(string message)
		{
			Warning(message, null);
		}

		public static void Admin(string message, string details)
		{
			Logger.Log(LogLevel.Admin, message, details);
		}

		public static void Admin(string message)
		{
			Admin(message, null);
		}

		public static void Error(string message, string details)
		{
			Logger.Log(LogLevel.Error, message, details);
		}

		public static void Error(string message, System.Exception error)
		{
			Logger.Log(LogLevel.Error, message, error.ToString());
		}

		public static void Error(string message)
		{
			Logger.Log(LogLevel.Error, message, null);
		}

		//------------------------------------------------------------
		#endregion Extra Logging Methods
		//============================================================
	}

	//------------------------------------------------------------
	#endregion Logger
	//============================================================


} // namespace ixvarel.Logger
