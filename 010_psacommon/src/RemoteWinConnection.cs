/*
 * Opens and closes a temporary Windows network connection to \\host or \\host\resource with
 * explicit credentials through the Mpr WNet API. A successful connect stores the parameters, host
 * and resource name. Connected, RemoteName and CancelNetworkConnection all depend on m_connParams
 * being non-null, and they rebuild the same remote name from the stored parts. Dispose cancels the
 * connection and discards any error, so the class fits a using block.
 */
using System;
using System.ComponentModel;
using System.Runtime.InteropServices;

namespace psacommon
{
	public class RemoteWinConnection : IDisposable
	{
		/// <summary>
		/// The login can change after construction, but the password is fixed once the constructor
		/// runs.
		/// </summary>
		public class ConnectionParameters
		{
			private string m_AdminLogin = "";
			private string m_AdminPassword = "";

			public ConnectionParameters(string adminLogin, string adminPassword)
			{
				m_AdminLogin = adminLogin;
				m_AdminPassword = adminPassword;
			}

			public string AdminLogin
			{
				get { return m_AdminLogin; }
				set { m_AdminLogin = value; }
			}

			public string AdminPassword
			{
				get { return m_AdminPassword; }
			}
		}
    
		#region connections

		/// <summary>
		/// Field order follows the native NETRESOURCE layout that WNetAddConnection2A reads. Only
		/// the type and remote name are filled in here.
		/// </summary>
		public struct NETRESOURCE
		{
			public uint dwScope;
			public uint dwType;
			public uint dwDisplayType;
			public uint dwUsage;
			public string  lpLocalName;
			public string  lpRemoteName;
			public string  lpComment;
			public string  lpProvider;
		}

		private const int RESOURCETYPE_DISK	= 0x00000001;
		/// <summary>
		/// Marks the connection as not remembered for restoration at the next logon.
		/// </summary>
		private const int CONNECT_TEMPORARY = 0x00000004;

		private const int NO_ERROR = 0;
		private const int FALSE = 0;
		private const int TRUE = 1;

		[DllImport("Mpr", CharSet = CharSet.Ansi, SetLastError = true)]
			internal static extern int WNetAddConnection2A( ref NETRESOURCE lpNetResource, string lpPassword, string lpUserName, int dwFlags);

		[DllImport("Mpr", CharSet = CharSet.Ansi, SetLastError = true)]
			internal static extern int WNetCancelConnection2A( string lpName, uint dwFlags, int fForce);

		#endregion //connections

		#region members
		
		private ConnectionParameters m_connParams = null;
		private string m_host;
		private string m_resourceName;
		#endregion //members

		public void ConnectToNetworkResource(
			string host, 
			ConnectionParameters connParams
			)
		{
			ConnectToNetworkResource( host, null, connParams );
		}

		public void ConnectToNetworkResource(
			string host, 
			string resourceName, 
			ConnectionParameters connParams
			)
		{
			if (host == null)
				throw new ArgumentNullException("host");
			if (connParams == null)
				throw new ArgumentNullException("connParams");
			// m_host is stored before the attempt, but m_connParams only after success, so a
			// failed call leaves Connected false. Host srv with resource share gives \\srv\share,
			// and a null resource gives \\srv.
			m_host = host;

			NETRESOURCE newResource = new NETRESOURCE();
			newResource.dwType = RESOURCETYPE_DISK;
			newResource.lpLocalName = null;
			newResource.lpRemoteName = @"\\" + m_host + (resourceName!=null ? @"\" + resourceName : "");
			newResource.lpProvider = null;
			int nResult = WNetAddConnection2A(ref newResource,
				connParams.AdminPassword, connParams.AdminLogin, CONNECT_TEMPORARY);

			if( nResult != NO_ERROR )
			{
				Win32Exception win32Error = new Win32Exception(nResult);
				throw new ApplicationException(String.Format("Unable to open network connection: {0}", win32Error.Message));
			}

			m_connParams = connParams;
			m_resourceName = resourceName;
		}

		public void CancelNetworkConnection()
		{
			if( m_connParams == null )
				return;

			string remoteName = @"\\" + m_host + (m_resourceName!=null ? @"\" + m_resourceName : "");
			// Force is TRUE, so the connection is dropped even when files are open. On failure the
			// state is kept and Connected stays true.
			int nResult = WNetCancelConnection2A(remoteName, 0, TRUE);
			if( nResult != NO_ERROR )
			{
				Win32Exception win32Error = new Win32Exception(nResult);
				throw new ApplicationException(String.Format("Unable to close connection: {0}", win32Error.Message));
			}

			m_connParams = null;
			m_host = null;
			m_resourceName = null;
		}

		public bool Connected
		{
			get { return m_connParams != null; }
		}

		public string RemoteName
		{
			get
			{
				if( m_connParams != null )
					return @"\\" + m_host + (m_resourceName!=null ? @"\" + m_resourceName : "");

				return null;
			}
		}

		public void Dispose()
		{
			try
			{
				CancelNetworkConnection();
			}
			catch {}
		}

		/// <summary>
		/// For \\srv\share\dir the first backslash after index 2 is at 5, which gives srv. For
		/// \\srv, with no further backslash, it returns srv. A path that does not start with two
		/// backslashes throws ArgumentException.
		/// </summary>
		public static string GetHostName( string path )
		{
			if( !path.StartsWith(@"\\") )
				throw new ArgumentException(String.Format("Path is not network path ({0})", path));

			int skipFirstSlashes = 2;
			int firstSlashAfter2Slashes = path.IndexOf(@"\", skipFirstSlashes);
			if( firstSlashAfter2Slashes == -1 )
			{
				return path.Substring(skipFirstSlashes);
			}
			return path.Substring(skipFirstSlashes, firstSlashAfter2Slashes - skipFirstSlashes);
		}
	}  	
}
