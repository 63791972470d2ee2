/*
 * Drives a mail server through a COM object named "hMailServer.Application", making every call on
 * mailApp by late-bound reflection. When a password is set, doCheckDb connects before the base
 * check, and doAfterSuccessInit then authenticates with the stored login. doGetDataPath prefers a
 * data folder read from the server's ini file over the base path. restartService stops and starts
 * the server only when it reports the running state.
 */
using System;
using System.Runtime.InteropServices;
using System.Diagnostics;
using System.IO;
using System.Collections;
using System.Reflection;
using hMailmailsrvprovider;
using MailMsgMigrMng;

namespace hMail4mailsrvprovider
{
	public class hMail4srvprovider : hMailsrvprovider
	{
		private const string STD_LOGIN = "Administrator";
		
        public hMail4srvprovider() : base(MailSrvProviderFlags.RemotingObj | MailSrvProviderFlags.ReadOnlyMigrate | MailSrvProviderFlags.WriteMigrate | MailSrvProviderFlags.DeleteMigrate)  
        {
			// Both login parameters start unset, and the two writes are grouped between
			// BeginUpdate and EndUpdate.
			BeginUpdate();
			LoginName = null;
			LoginPassword = null;
			this.EndUpdate();
		}

		#region Configuration Parameter

		public string LoginName
		{
			get { return this.GetParameterValue("LoginName"); }
			set { 
				// An empty name is stored as null, so doAfterSuccessInit later replaces it with
				// STD_LOGIN.
				if (value == string.Empty) value = null;
				this.SetParameterValue("LoginName", value); 
			}
		}

		public string LoginPassword
		{
			get { return this.GetParameterValue("LoginPassword"); }
			set { this.SetParameterValue("LoginPassword", value); }
		}

		#endregion


		#region Provider Metadata

		protected override string getClassName()
    	{
			return "hMailServer.Application"; 
		}
	
	    public override string IdString { get { return "hMail4"; } }
	
		#endregion

		#region Abstract Application methods implementation

        protected override void doCheckDb()
        {
            // Without a password, neither Connect nor the base check runs.
            if (String.IsNullOrEmpty(LoginPassword))
                return;
			
			this.mailApp.GetType().InvokeMember("Connect", BindingFlags.InvokeMethod, null, this.mailApp, null);

			base.doCheckDb();
		}

		protected override void doAfterSuccessInit()
		{
            if (String.IsNullOrEmpty(LoginPassword))
                return;

            try
            {
                // The default name is written back to the parameter, so GetConnectionParameters
                // later reports it.
                if (String.IsNullOrEmpty(LoginName)) LoginName = STD_LOGIN;
                MailLogger.Debug(String.Format("Authenticate settings {0}", LoginName));
                object result = this.mailApp.GetType().InvokeMember("Authenticate", BindingFlags.InvokeMethod, null, this.mailApp, new object[] { LoginName, LoginPassword });				
				// A null result from Authenticate counts as a failed login and is passed on to
				// the caller.
				if (result == null)
					throw new MailSrvProviderConnectException("Authentication failed!");
			}
			catch(Exception e)
			{
				// Connect failures pass through unchanged, and COM errors become connect failures.
				// Any other exception is only logged, so initialisation still succeeds.
				if (e is MailSrvProviderConnectException)
					throw;
				if (e is System.Runtime.InteropServices.COMException)
				{
					MailLogger.Debug("hMail4srvprovider::authenticate", e.Message);
					throw new MailSrvProviderConnectException("Authentication failed!");
				}
				else
					MailLogger.IgnoreError(e);
			}
		}

        protected override string doGetDataPath()
		{
			string result = base.doGetDataPath();

			try {
				if ( result != null && Directory.Exists(result) ) {
					// For example, a result of C:\hMail\Data gives the ini path
					// C:\hMail\bin\hMailServer.ini.
					string ini = System.IO.Path.Combine(Path.GetDirectoryName(result), "bin\\hMailServer.ini");					
					if ( File.Exists(ini) ) {
						bool sectionFound = false;
						using(StreamReader configReader = new StreamReader(ini)) {
							string line;
							while((line = configReader.ReadLine()) != null)
							{
								// Lines are lowercased before matching, so the section and key
								// names match in any case. A returned folder comes back in
								// lowercase.
								line = line.Trim().ToLower();
								if (sectionFound ) {
									if ( line.StartsWith("datafolder") ) {
										int idx = line.IndexOf('=');
										if (idx > 0) {
											line = line.Substring(idx + 1).Trim();
											// A datafolder value naming a missing directory is
											// skipped, and the scan continues.
											if ( Directory.Exists(line) ) {
												MailLogger.Debug("Read path from ini file", line);
												return line;
											}
										}
									}
								}
								else if ( line.ToLower() == "[directories]" ) sectionFound = true;
							}
						}
					}
				}
			} catch (Exception e) { MailLogger.HandleException(e, false, true); }		
			// The base path is returned when there is no ini file, no usable entry, or a logged
			// exception.
			return result;
		}

		protected override void restartService()
		{
			int state = (int)this.mailApp.GetType().InvokeMember("ServerState", BindingFlags.GetProperty, null, this.mailApp, null);
			if (state == 3)
			{ // 3 - SERVER_STATE_RUNNING
				this.mailApp.GetType().InvokeMember("Stop", BindingFlags.InvokeMethod, null, this.mailApp, null);
				this.mailApp.GetType().InvokeMember("Start", BindingFlags.InvokeMethod, null, this.mailApp, null);
			}
		}

		#endregion

		#region Public & Internal methods

		public override Hashtable GetConnectionParameters()
		{
			// Without a password, no parameters are returned. The name is sent even when it is
			// null.
			if (LoginPassword != null)
			{
				Hashtable result = new Hashtable();
				result.Add("SysLogin", LoginName);
				result.Add("SysPassword", LoginPassword);

				logConnectionParameters(result);

				return result;
			}
			else 
				return null;
		}

		#endregion
	}
}
