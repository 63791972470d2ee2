using System;
using System.Threading;
using psaobsolete.LongPath;

namespace psacommon
{
	/// <summary>
	/// Implementation execution control class via mutex.
	/// Example:
	/// 	using (psacommon.ExclusiveTask exclTask = new psacommon.ExclusiveTask(name))} 
	/// 	{
	/// 		//  critical section
	/// 	}
	/// 	
	/// </summary>
	public class ExclusiveTask:IDisposable
	{
		/// <summary>
		/// Set mutex and wait.
		/// </summary>
		/// <param name="name"></param>
		public ExclusiveTask(string name)
		{
			// initiallyOwned is false, so ownership comes only from WaitOne, which waits with no
			// timeout until every other holder of the named mutex lets go.
			m_mutex = new Mutex(false,name);
			m_mutex.WaitOne();
		}

		~ExclusiveTask()
		{
			Dispose(false);
		}

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// m_mutex is set to null after release, so a second Dispose does nothing.
		/// </summary>
		protected void Dispose(bool disposing)
		{
			if(disposing && m_mutex!=null) {
				m_mutex.ReleaseMutex();
				m_mutex.Close();
				m_mutex = null;
			}
		}
		protected Mutex m_mutex;
	}
}
