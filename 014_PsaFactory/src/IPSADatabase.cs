/*
 * Declares the contract for a database connection that runs SQL text, returns recordsets stepped
 * with next() and read by column index or name, escapes values, reports which provider it uses,
 * and raises events carrying SQL text.
 */
using System;

namespace PsaFactory
{
    public interface IPSARecordset : IDisposable
    {
        void close();
        bool next();
        int Count { get; }
        int columnCount { get; }
        string getColumnName(int index);
        string getItemByName(string Name);
        bool isNull(int index);
        bool isEmpty(int index);
        string getItem(int Index);
        string this[int Index] { get; }
    }

    /// <summary>
    /// Handlers receive the SQL text of the query or statement that raised the event.
    /// </summary>
    public delegate void OnQueryEvent(string sql);

    public interface IPSADatabase :IDisposable
    {
        IPSARecordset query(string sql);
        void execute(string sql);
        string getParam(string paramName);

        string providerName { get; }
        string escapeValue(string value);

        event OnQueryEvent OnQuery;
        event OnQueryEvent OnSqlExec;

        bool isMySqlProvider { get; }
        bool isMsSqlProvider { get; }
        bool isJetProvider { get; }
    }
}
