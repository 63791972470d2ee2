/*
 * Keeps log entries in an in-memory DataTable instead of a file. Entries can later be queried by
 * level and time range (Select) or drained all at once (ExtractAll). physicalWrite appends one row
 * per entry; when the table reaches its cap, the earliest rows are dropped. The Trace and Admin
 * subclasses split the levels between two such tables, as the file writers do.
 */
using System;
using System.Collections;
using System.Globalization;
using System.Data;

namespace ixvarel.Logger
{
	public abstract class MemoryLogWriter : AbstractLogWriter, IDisposable
	{
		#region consts

		/// <summary>
		/// The cap on stored rows. The trim step comes from it: 50000 / 10 = 5000.
		/// </summary>
		static readonly int m_maxRowCount = 50000;
		static readonly int m_deleteRowCount = m_maxRowCount / 10;
		/// <summary>
		/// DataTable filter expressions, with dates as #...# literals. Select fills them with
		/// invariant-culture date strings, which carry whole seconds only.
		/// </summary>
		static readonly string SELECT_FORMAT = "timestamp >= #{0}# and timestamp <= #{1}#";
		static readonly string SELECT_WITHLEVEL_FORMAT = "level = {0} and timestamp >= #{1}# and timestamp <= #{2}#";

		private class Columns
		{
			public const string m_Timestamp	= "timestamp";
			public const string m_Level		= "level";
			public const string m_Level_str	= "level_str";
			public const string m_Message	= "message";
			public const string m_Details	= "details";
		}

		#endregion

		private DataTable	m_storage;

		public MemoryLogWriter(string name)
			: base(name)
		{
			m_storage = CreateStorage();
		}

		public void Clear()
		{
			if (m_storage != null)
				m_storage.Clear();
		}

			
		/// <summary>
		/// A level of 0 means no level filter. Any other value is compared with the stored byte
		/// level. Both time bounds are inclusive.
		/// </summary>
		public LogData[] Select(byte level, DateTime start, DateTime finish)
		{
			string select_string = string.Empty;

			if (level == 0)
				select_string = string.Format(
					SELECT_FORMAT,
					start.ToString(CultureInfo.InvariantCulture),
					finish.ToString(CultureInfo.InvariantCulture));
			else
				select_string = string.Format(
					SELECT_WITHLEVEL_FORMAT,
					level,
					start.ToString(CultureInfo.InvariantCulture),
					finish.ToString(CultureInfo.InvariantCulture));

			return RowToLogData(m_storage.Select(select_string));
		}

		/// <summary>
		/// Copies the rows into an array before removing them, because the live Rows collection
		/// cannot change while being enumerated. Afterwards the table is empty, apart from rows
		/// added concurrently.
		/// </summary>
		public LogData[] ExtractAll()
		{
			DataRow[] selectArray = 
				(DataRow[])(new ArrayList(m_storage.Rows)).ToArray(typeof(DataRow));

			LogData[] logArray = RowToLogData(selectArray);

			foreach (DataRow row in selectArray)
				m_storage.Rows.Remove(row);

			return logArray;
		}


		protected override void physicalWrite(LogLevel level, DateTime date, string message, string details)
		{
			// An entry with neither message nor details is not stored.
			if (string.IsNullOrEmpty(message) && string.IsNullOrEmpty(details))
				return;

			// Values follow the column order set up in CreateStorage.
			DataRow row = m_storage.Rows.Add(
								date,
								(byte)level,
								level.ToString(),
								message,
								details);

			// Marks the row Unchanged so the table keeps no pending-change state for it.
			row.AcceptChanges();
			CheckOnFullStorageLoading();
		}

		public void Dispose()
		{
			if (m_storage != null)
			{
				m_storage.Dispose();
				m_storage = null;

				GC.SuppressFinalize(this);
			}
		}


		private void CheckOnFullStorageLoading()
		{
			if (m_storage.Rows.Count >= m_maxRowCount)
			{
				try
				{
					m_storage.BeginLoadData();
					DataRowCollection rows = m_storage.Rows;
					// Deletes rows at indexes deleteCount down to 0. At 50000 rows, deleteCount =
					// min(5000, 49999) = 5000, so the 5001 earliest-added rows go and 44999
					// remain.
					int deleteCount = Math.Min(m_deleteRowCount, rows.Count - 1);
					for (int i = deleteCount; i >= 0; i--)
					{
						DataRow row = rows[i];
						row.Delete();
						row.AcceptChanges();
					}
				}
				finally
				{
					m_storage.EndLoadData();
				}

			}
		}

		/// <summary>
		/// Returns an empty array, never null, when there are no rows.
		/// </summary>
		static LogData[] RowToLogData(DataRow[] rows)
		{
			if (rows != null && rows.Length > 0)
			{
				int rowCount = rows.Length;

				LogData[] logs = new LogData[rowCount];

				for (int i = 0; i < rowCount; i++)
				{
					logs[i] = dataRowTologData(rows[i]);
				}
				return logs;
			}
			return new LogData[0];
		}

		/// <summary>
		/// A null message or details stored in the row is read back as null.
		/// </summary>
		static LogData dataRowTologData(DataRow dataRow)
		{
			return new LogData(
							(LogLevel)(dataRow["level"]),
							(dataRow.IsNull("message")) ? null : (string)dataRow["message"],
							(dataRow.IsNull("details")) ? null : (string)dataRow["details"],
							(DateTime)dataRow["timestamp"]);
		}

		/// <summary>
		/// Only message and details may be null; timestamp, level and level name are always set by
		/// physicalWrite.
		/// </summary>
		static DataTable CreateStorage()
		{
			DataTable dataTable = new DataTable();
			DataColumn column = null;

			//create timestamp column
			column = dataTable.Columns.Add(Columns.m_Timestamp, typeof(DateTime));
			column.AllowDBNull = false;

			//create level column
			column = dataTable.Columns.Add(Columns.m_Level, typeof(byte));
			column.AllowDBNull = false;

			//create level string column
			column = dataTable.Columns.Add(Columns.m_Level_str, typeof(String));
			column.AllowDBNull = false;

			//create message column
			column = dataTable.Columns.Add(Columns.m_Message, typeof(String));
			column.AllowDBNull = true;

			//create details column
			column = dataTable.Columns.Add(Columns.m_Details, typeof(String));
			column.AllowDBNull = true;

			return dataTable;
		}
	}

	//============================================================
	#region class TraceMemoryLogWriter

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

	} // end class trace memory log writer

	#endregion

	//============================================================
	#region class AdminMemoryLogWriter

	public class AdminMemoryLogWriter : MemoryLogWriter
	{
		public AdminMemoryLogWriter(string name) : base(name) { }

		protected override bool enableWrite(LogLevel level, DateTime date, string message, string details)
		{
			return level == LogLevel.Admin;
		}

	} // end class admin log writer

	#endregion
}
