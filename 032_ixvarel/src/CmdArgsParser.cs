/*
 * Parses command-line arguments into an ordered list of names and a name-to-value table. An
 * argument of the form name=value is split at the first '=', any other argument is kept as a name
 * with a null value, and a repeated name throws. setNames later gives names to positional
 * arguments so the string indexer can read both kinds.
 */
using System;
using System.Collections;


namespace ixvarel
{
    public class CmdArgsParser
    {
        protected ArrayList m_args = new ArrayList();
        protected Hashtable m_values = new Hashtable();

        public CmdArgsParser(string[] args)
        {
            foreach (string arg in args)
            {
                string name = null;
                string value = null;

                // Only equPos > 0 splits, so "=x" is kept whole as a name, while "a=b=c" gives
                // name "a" and value "b=c".
                int equPos = arg.IndexOf('=');

                if (equPos > 0)
                {
                    name = arg.Substring(0, equPos);
                    value = arg.Substring(equPos + 1);
                }
                else
                {
                    name = arg;
                }

                if (m_values.Contains(name))
                {
                    throw new ApplicationException(string.Format("Duplicate parameter {0}", name));
                }

                m_args.Add(name);
                m_values.Add(name, value);
            }
        }

        // make named from anonymous parameters
        public void setNames(string[] names)
        {
            // Index 0 is skipped, so names[k] gets m_args[k + 1]. For args {"tool","in.txt"} and
            // names {"input","output"}, input becomes "in.txt" and output becomes null, which
            // still passes Contains.
            int i = 1; // skip first argument ( utility name )

            foreach (string name in names)
            {
                if (i < m_args.Count)
                {
                    // anon parameter is found, convert it to named
                    m_values[name] = m_args[i];
                }
                else
                {
                    m_values[name] = null;
                }

                ++i;
            }
        }

        public int Count { get { return m_args.Count; } }

        public string this[int index] // anonymous arguments
        {
            get { return (string)m_args[index]; }
        }

        public int Index(string name)
        {
            return m_args.IndexOf(name);
        }

        public string this[string name] // named arguments
        {
            get
            {
                // Unknown names throw, while names stored with a null value return null.
                if (!m_values.ContainsKey(name))
                {
                    throw new Exception(string.Format("Missing expected parameter {0}", name));
                }
                return (string)m_values[name];
            }
        }

        public bool Contains(string name)
        {
            return m_values.ContainsKey(name);
        }
    }
}
