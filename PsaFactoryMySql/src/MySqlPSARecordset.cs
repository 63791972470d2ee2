/*
 * Wraps the result of one MySQL query as an IPSARecordset. The constructor reads the whole reader
 * up front, copying the column names and turning every value into a string with ToText, so the
 * reader is no longer needed once construction ends. A cursor starts before the first row, and
 * next moves it. Every getter reads the row the cursor points at and fails until next has returned
 * true. close drops the rows, after which the recordset reports no rows and has no current row.
 */
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Text;
using MySqlConnector;
using PsaFactory;

namespace PsaFactoryMySql
{
    /// <summary>
    /// The rows of one query, walked forward with next. A database NULL reads as null.
    /// </summary>
    public class MySqlPSARecordset : IPSARecordset
    {
        private readonly string[] m_columns;
        private List<string[]> m_rows = new List<string[]>();
        private int m_current = -1;

        internal MySqlPSARecordset(MySqlDataReader reader)
        {
            m_columns = new string[reader.FieldCount];
            for(int i = 0; i < m_columns.Length; i++)
                m_columns[i] = reader.GetName(i);
            while(reader.Read()) {
                string[] row = new string[m_columns.Length];
                for(int i = 0; i < row.Length; i++)
                    row[i] = ToText(reader, i);
                m_rows.Add(row);
            }
        }

        /// <summary>A column's value as MySQL writes it: dates as yyyy-MM-dd HH:mm:ss, blobs as UTF-8.</summary>
        internal static string ToText(MySqlDataReader reader, int index)
        {
            object value = reader.GetValue(index);
            // DBNull becomes null, which is what isNull and isEmpty test for.
            if(value is DBNull)
                return null;
            if(value is byte[])
                return Encoding.UTF8.GetString((byte[])value);
            if(value is DateTime)
                return ((DateTime)value).ToString(reader.GetDataTypeName(index) == "DATE" ? "yyyy-MM-dd" : "yyyy-MM-dd HH:mm:ss", CultureInfo.InvariantCulture);
            // The invariant culture keeps decimal separators and number formats independent of the
            // machine's locale.
            return Convert.ToString(value, CultureInfo.InvariantCulture);
        }

        public void close()
        {
            // Only the row data is released; the column names stay readable through columnCount
            // and getColumnName.
            m_rows = null;
        }

        public bool next()
        {
            // The cursor stops one past the last row and stays there. With two rows, next returns
            // true, then true, then false on every later call.
            if(m_rows == null || m_current >= m_rows.Count)
                return false;
            m_current++;
            return m_current < m_rows.Count;
        }

        /// <summary>Rows in the result.</summary>
        public int Count
        {
            get { return m_rows == null ? 0 : m_rows.Count; }
        }

        public int columnCount
        {
            get { return m_columns.Length; }
        }

        public string getColumnName(int index)
        {
            return m_columns[index];
        }

        /// <summary>By column name, ignoring case; the first of equal names wins.</summary>
        public string getItemByName(string Name)
        {
            for(int i = 0; i < m_columns.Length; i++) {
                if(string.Compare(m_columns[i], Name, StringComparison.OrdinalIgnoreCase) == 0)
                    return getItem(i);
            }
            throw new IndexOutOfRangeException(string.Format("No column '{0}' in the result", Name));
        }

        public bool isNull(int index)
        {
            return getItem(index) == null;
        }

        /// <summary>True for NULL and for an empty string.</summary>
        public bool isEmpty(int index)
        {
            return string.IsNullOrEmpty(getItem(index));
        }

        public string getItem(int Index)
        {
            if(m_rows == null || m_current < 0 || m_current >= m_rows.Count)
                throw new InvalidOperationException("No current row: call next first");
            return m_rows[m_current][Index];
        }

        public string this[int Index]
        {
            get { return getItem(Index); }
        }

        public void Dispose()
        {
            close();
        }
    }
}
