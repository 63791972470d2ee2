using System;
using System.Collections;

namespace psacommon
{
	/// <summary>
	/// Class for parsing console command line.
	/// </summary>
	public class CmdArgsParser
	{
		/// <summary>
		/// Create and start parsing
		/// </summary>
		/// <param name="args">"Environment.GetCommandLineArgs()" or "Main(string[] args)" parameter</param>
		public CmdArgsParser( string[] args )
		{
			// Each argument is "name=value" or a bare name, and a bare name is stored with a null
			// value. Only an '=' after the first character splits, so "=x" becomes the name "=x"
			// with a null value.
			foreach(string arg in args) 
			{
				string name=null,val=null;
				int pos=arg.IndexOf('=');
				if (pos>0) {
					name = arg.Substring(0,pos);
					val = arg.Substring(pos+1);
				} else {
					name = arg;
				}
				// Names are compared case-sensitively, so "a=1 a=2" throws here while "a=1 A=2" is
				// accepted.
				if(m_values.Contains(name))
					throw new ApplicationException(
						string.Format("Duplicate parameter {0}",name));
				m_args.Add(name);
				m_values.Add(name,val);
			}
		}

		/// <summary>
		/// Set the names to the keys without value. NULL value will be set for non-defined keys.
		/// </summary>
		/// <param name="names">string array with names</param>
		public void setNames(string[] names)
		{
			// Positional names start at m_args[1], so m_args[0] is skipped (the program path when
			// built from Environment.GetCommandLineArgs()). The assignment overwrites an existing
			// name without the duplicate check, and names past the argument count get null.
			int pos=1;
			foreach(string name in names) 
			{
				if(pos < m_args.Count)
					m_values[name]=m_args[pos];
				else
					m_values[name]=null;
				pos++;
			}
		}

		/// <summary>
		/// Returns size of internal value list.
		/// </summary>
		public int Count
		{
			get {	return m_args.Count;	}
		}

		/// <summary>
		/// Return value by index.
		/// </summary>
		public string this[int index] 
		{
			get { return(string)m_args[index]; }
		}

		/// <summary>
		/// Return index of named argument or -1 if theres no such name.
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		public int Index(string name)
		{
			return m_args.IndexOf(name);
		}

		/// <summary>
		/// Return value by name.
		/// </summary>
		public string this[string name] 
		{
			get 
			{ 
				// A name stored with a null value returns null. Only an absent name throws.
				if(!m_values.ContainsKey(name))
					throw new Exception(
						string.Format("Missing expected parameter {0}",name));
				return(string)m_values[name];
			}
		}

		/// <summary>
		/// Returns true if there is such name in list.
		/// </summary>
		/// <param name="name"></param>
		/// <returns></returns>
		public bool Contains(string name)
		{
			return m_values.ContainsKey(name);
		}

		/// <summary>
		/// m_args holds names in command-line order for the int indexer. setNames adds only to
		/// m_values, so Count and this[int] don't change.
		/// </summary>
		protected ArrayList		m_args = new ArrayList();
		protected Hashtable		m_values = new Hashtable();
	}
}
