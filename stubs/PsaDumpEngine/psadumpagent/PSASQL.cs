// Stand-in for the panel's dump engine (psadumpagent): the psa database as the dump agents read
// it, over 014's IPSADatabase.
using System;
using System.Reflection;
using System.Xml.Serialization;
using PsaFactory;

namespace psadumpagent
{
    public class PSASQLDatabase
    {
        private readonly IPSADatabase m_db;

        public PSASQLDatabase(IPSADatabase db)
        {
            m_db = db;
        }

        public PSASQLRecordSet query(string sql)
        {
            return new PSASQLRecordSet(m_db.query(sql));
        }

        /// <summary>
        /// For a value put between quotes in SQL text.
        /// </summary>
        public string escape(string value)
        {
            return m_db.escapeValue(value);
        }
    }

    /// <summary>
    /// A forward-only result: call next before reading a row; values are strings, null for NULL.
    /// </summary>
    public class PSASQLRecordSet : IDisposable
    {
        private readonly IPSARecordset m_rs;

        public PSASQLRecordSet(IPSARecordset rs)
        {
            m_rs = rs;
        }

        public bool next()
        {
            return m_rs.next();
        }

        public string this[int index]
        {
            get { return m_rs[index]; }
        }

        public string this[string name]
        {
            get { return m_rs.getItemByName(name); }
        }

        public string getItemByName(string name)
        {
            return m_rs.getItemByName(name);
        }

        /// <summary>
        /// The column's value as a member of T, found by its XML name or by its own name; a value
        /// that names none throws ArgumentException.
        /// </summary>
        public T getEnum<T>(string name)
        {
            string value = m_rs.getItemByName(name);
            foreach (FieldInfo field in typeof(T).GetFields(BindingFlags.Public | BindingFlags.Static))
            {
                XmlEnumAttribute xmlName = (XmlEnumAttribute)Attribute.GetCustomAttribute(field, typeof(XmlEnumAttribute));
                if (xmlName != null && xmlName.Name == value)
                {
                    return (T)field.GetValue(null);
                }
            }
            return (T)Enum.Parse(typeof(T), value);
        }

        public void Dispose()
        {
            m_rs.Dispose();
        }
    }
}
