/*
 * Declares the ANSI Mpr functions that connect and cancel network resources, with constant classes
 * for their flags, resource types and results.
 */
using System.Runtime.InteropServices;

namespace Legacy.Mpr
{
	public class Network {
		public const int RESOURCE_GLOBALNET      = 0x00000002;   // All network resources
		/// <summary>
		/// Result codes; compare them with the uint that WNetAddConnection2A returns.
		/// </summary>
		public const int ERROR_SESSION_CREDENTIAL_CONFLICT=1219;

		public const int NO_ERROR  =0;
		/// <summary>
		/// Used as fForce of WNetCancelConnection2A.
		/// </summary>
		public const int FALSE		= 0;

		/// <summary>
		/// ExactSpelling binds only to the A entry point; strings are passed as ANSI, and the
		/// resource record is passed by reference.
		/// </summary>
		[DllImport("Mpr", CharSet = CharSet.Ansi, SetLastError=true, ExactSpelling=true)]
		public static extern uint WNetAddConnection2A(
			ref psacommon.RemoteWinConnection.NETRESOURCE lpNetResource,
			string lpPassword,
			string lpUserName,
			int dwFlags);

		[DllImport("Mpr", CharSet = CharSet.Ansi, SetLastError=true, ExactSpelling=true)]
		public static extern uint WNetCancelConnection2A(
			string lpName,
			uint dwFlags,
			int fForce);
	}

	public class ConnectionType {

		/// <summary>
		/// Bit flags for dwFlags of WNetAddConnection2A; combine them with |.
		/// </summary>
		public const int CONNECT_INTERACTIVE      = 0x00000008;
		public const int CONNECT_PROMPT           = 0x00000010;
		public const int CONNECT_REDIRECT         = 0x00000080;
		public const int CONNECT_UPDATE_PROFILE	  = 0x00000001;
		public const int CONNECT_COMMANDLINE      = 0x00000800;   // Force use of CommandLine text...
		public const int CONNECT_CMD_SAVECRED     = 0x00001000;	
	}
	
	/// <summary>
	/// Values for the type field of the resource record.
	/// </summary>
	public class ResourceType {
		public const int RESOURCETYPE_ANY		= 0;
		public const int RESOURCETYPE_DISK		= 1;
		public const int RESOURCETYPE_PRINT		= 2;
	}

}
