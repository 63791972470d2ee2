/*
 * Static helpers that read the installed product version through the Windows Installer COM API,
 * gate utilities on that version and on whether the IsSmb upgrade code has a product, set
 * floating-point exception masks through _controlfp, and locate SQL Server default data and log
 * directories. Every version check goes through getVersionByUpgradeCode, which creates and
 * releases its own installer object on each call, so every property read or check queries the
 * installer again. The SQL helpers need an already open connection and choose a query strategy
 * from the server's major version.
 */
using System;
using System.Data.SqlClient;
using System.Diagnostics;
using System.IO;
using System.Runtime.InteropServices;
using System.Security.Cryptography;

using WindowsInstaller;

namespace psacommon {
	public class PSAUtils {
		/// <summary>
		/// Passed as the mask to _controlfp, so only the control-word bits it selects are set to
		/// _EM_INVALID's value.
		/// </summary>
		private const int _MCW_EW = 524319;
		private const int _EM_INVALID = 16;

		[DllImport("msvcrt.dll")]
		private static extern int _controlfp(int IN_New, int IN_Mask);

		public static void showHelp(string helpFileName, string helpPath)
		{
			if (helpFileName != null) {
				Process helpProcess = new Process();
				helpProcess.StartInfo.FileName = (helpPath == null) ? helpFileName : Path.Combine(helpPath, helpFileName);
				helpProcess.Start();
			}
		}
		/// <summary>
		/// Returns the highest version among the products related to the upgrade code, or null when
		/// none has a usable Version property. The property holds a packed integer: 83952131
		/// (0x05010203) yields 5.1.3, because bits 8 to 15 are dropped. A product whose value fails
		/// to parse is logged as a warning and skipped. The COM object is released in finally even
		/// when enumeration throws.
		/// </summary>
		private static Version getVersionByUpgradeCode(string upgradeCode)
		{
			Version ver = null;
			Installer installer = new WindowsInstaller.InstallerClass();
			try {
				StringList products = installer.get_RelatedProducts (upgradeCode);
				foreach (string productCode in products)
					try {
						string pi = installer.get_ProductInfo(productCode, "Version");
						if (pi.Length <= 0)
							continue;
						int packedVersion = int.Parse (pi);
						Version prodVer = new Version (packedVersion >> 24, (packedVersion >> 16) & 255, packedVersion & 255);
						if (ver == null || ver < prodVer)
							ver = prodVer;
					} catch (Exception ex) {
						Log.WriteEntry ("Zalnotor Utils", "getVersion ProductInfo(" + productCode + "):" + ex, EventLogEntryType.Warning);
					}
			} finally {
				Marshal.ReleaseComObject (installer);
			}

			return ver;
		}
		/**
		*	Get current zalnotor version
		*/
		public static Version getPSAVersion()
		{
			// Takes the highest version across five upgrade codes. A null candidate never replaces
			// ver, because Version compares any instance as greater than null.
			Version ver = getVersionByUpgradeCode ("{420FF3A6-FF3D-4B04-A9F2-896B2692EFB7}");
            Version tmp = getVersionByUpgradeCode("{8B7DC4BD-FE7F-4476-99FB-1BE372DAAE50}");
			Version server = getVersionByUpgradeCode ("{C7BC8B2E-EFB8-43c8-8BD4-91F754A2BF01}");
            Version win = getVersionByUpgradeCode("{BB97C2E6-CFBF-42a5-B983-DADE7674926E}");
            Version client = getVersionByUpgradeCode("{56BF693E-B1D7-4b65-8D2B-87894C09CF93}");
			
			if (ver == null || ver < tmp)
				ver = tmp;

			if (ver == null || ver < server)
				ver = server;

            if (ver == null || ver < win)
                ver = win;

            if (ver == null || ver < client)
                ver = client;

			if (ver == null)
				throw new System.InvalidProgramException ("This utility require Zalnotor to be installed");

			return ver;
		}

		/**
		*	Check Zalnotor install version and raise exception if not needed
		*/
		public static void checkPSAVersion (Version neededVer)
		{
			Version ver = getPSAVersion ();

			// Only major and minor must match: installed 5.1.3 passes for needed 5.1.0 but fails
			// for 5.2.0.
			if (ver.Major != neededVer.Major || ver.Minor != neededVer.Minor)
				throw new System.InvalidProgramException (string.Format("This utility require Zalnotor {0}.x to be installed", neededVer.ToString(2)));
		}

		/// <summary>
		/// Queries the installer again on every read. It is true when any related product for this
		/// upgrade code reports a version.
		/// </summary>
		public static bool IsSmb
		{
			get {
				Version ver = getVersionByUpgradeCode("{C7BC8B2E-EFB8-43c8-8BD4-91F754A2BF01}");

				return ver != null;
			}
		}

		/// <summary>
		/// True when the installed major.minor equals that of any entry. Build numbers are ignored,
		/// and an empty array gives false.
		/// </summary>
		public static bool CheckVersions (Version[] neededVersions)
		{
			Version ver = getPSAVersion ();

			if (null == ver)
				return false;

			foreach (Version v in neededVersions) {
				if (v.Major == ver.Major && v.Minor == ver.Minor)
					return true;
			}

			return false;
		}

		/// <summary>
		/// This check and CheckSmbVersions exclude each other: each first gates on IsSmb, then
		/// applies CheckVersions.
		/// </summary>
		public static bool CheckPanelVersions (Version[] neededVersions)
		{
			if (IsSmb)
				return false;

			return CheckVersions (neededVersions);
		}

		public static bool CheckSmbVersions (Version[] neededVersions)
		{
			if (!IsSmb)
				return false;

			return CheckVersions (neededVersions);
		}

		/**
		*	Resolve floating-point exception. To prevent restart utility each time exception occurs call it after each runtime.
		*/
		public static void FixFPU()
		{
			_controlfp(_MCW_EW, _EM_INVALID);
		}

		/// <summary>
		/// Reads master's dbid and file from sysdatabases and throws ApplicationException when no
		/// row exists. Both outputs default to that file's directory. Rows in sysaltfiles named
		/// master and masterlog then override the data and log directories. The dbid is cast to
		/// short to match the smallint column.
		/// </summary>
		private static void GetSQLDataLocationsForMSSQL2000(SqlConnection con,
			ref string path,
			ref string logPath)
		{
			SqlCommand infoCommand = con.CreateCommand();
			infoCommand.CommandText = "select dbid, filename from master.dbo.sysdatabases where name = 'master'";

			short masterDBId = 0;
			string masterFile = "";
			using (SqlDataReader reader = infoCommand.ExecuteReader())
			{
				if (!reader.Read())
					throw new ApplicationException("Unable read info about database 'master' from table 'master.dbo.sysdatabases'");

				masterDBId = (short)reader["dbid"];
				masterFile = (string)reader["filename"];
				reader.Close();
			}

			SqlCommand altDataInfoCommand = con.CreateCommand();
			altDataInfoCommand.CommandText = String.Format("select name, filename from master.dbo.sysaltfiles where dbid = {0}", masterDBId);

			string dataPath = Path.GetDirectoryName(masterFile);
			string logDataPath = Path.GetDirectoryName(masterFile);

			using (SqlDataReader reader = altDataInfoCommand.ExecuteReader())
			{
				while (reader.Read())
				{
					if ((string)reader["name"] == "master")
						dataPath = Path.GetDirectoryName((string)reader["filename"]);

					if ((string)reader["name"] == "masterlog")
						logDataPath = Path.GetDirectoryName((string)reader["filename"]);
				}
				reader.Close();
			}

			path = dataPath;
			logPath = logDataPath;
		}


		/**
		*	Retrieve Sql Server data paths at server
		*/
		public static void GetSQLDataLocations(SqlConnection con,
			ref string path,
			ref string logPath)
		{
			// A ProductVersion such as 10.50.1600.1 parses to major 10, which skips the 2012
			// branch and uses sys.master_files.
			SqlCommand infoCommand = new SqlCommand ("SELECT SERVERPROPERTY('ProductVersion')", con);
			Version ver = new Version ((string)infoCommand.ExecuteScalar ());

			if (ver.Major >= 11) { /* SQL 2012 or newer */
				infoCommand = new SqlCommand ("SELECT SERVERPROPERTY('InstanceDefaultDataPath'), SERVERPROPERTY('InstanceDefaultLogPath')", con);
				using (SqlDataReader reader = infoCommand.ExecuteReader ()) {
					// Both default paths must be non-empty; otherwise control falls through to the
					// sys.master_files queries below.
					if (reader.Read () && (!string.IsNullOrEmpty (reader.GetString (0)) && !string.IsNullOrEmpty (reader.GetString (1)))) {
						path = reader.GetString (0);
						logPath = reader.GetString (1);
						return;
					}
				}
			}

			if (ver.Major >= 9) {
				// master db
				infoCommand = new SqlCommand ("SELECT mf.physical_name FROM sys.master_files AS mf INNER JOIN sys.databases as sd ON sd.database_id = mf.database_id WHERE sd.name = 'master' AND mf.type='0'", con);
				path = Path.GetDirectoryName ((string)infoCommand.ExecuteScalar ());
				infoCommand = new SqlCommand ("SELECT mf.physical_name FROM sys.master_files AS mf INNER JOIN sys.databases as sd ON sd.database_id = mf.database_id WHERE sd.name = 'master' AND mf.type='1'", con);
				logPath = Path.GetDirectoryName((string)infoCommand.ExecuteScalar());
				if (String.IsNullOrEmpty(logPath))
					logPath = path;
				return;
			}

			// Version 8 and older lack sys.master_files, so the older system tables are read
			// instead.
			if (ver.Major <= 8) {
				GetSQLDataLocationsForMSSQL2000 (con, ref path, ref logPath);
			}
		}
	}
}
