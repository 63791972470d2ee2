/*
 * Backs up mail for one account of a registry-configured mail server and checks whether that
 * account exists. Per-domain settings live under the Domains key below IMAIL_PATH. The low bits of
 * the domain's Flags value pick how the account is checked: local Windows accounts through
 * NetUserGetInfo, an ODBC user table, or a per-user registry key. For backup, the user directory
 * comes from the ODBC USERDIR column or from the domain's TopDir. That directory tree is walked
 * recursively, and each .mbx file is split into messages by its .uid index. Each message goes to
 * the MailBackupWriter, and errors are counted and raised once the whole tree has been read.
 */
using MailMsgMigrMng;
using Microsoft.Win32;
using System;
using System.Text;
using ForeignMigratorCore.Logger;
using System.Runtime.InteropServices;
using System.IO;
using System.Data.Odbc;

namespace IMailmailsrvprovider
{
	/*
	 * Required for IMail:
	 *
     * Domain flag enum{
			0	DOMAIN_LOCAL		= 0x0010,
			1	DOMAIN_PREAUTH		= 0x0020,
			2	DOMAIN_USEPAM 		= 0x0040,
			3	DOMAIN_USENT  		= 0x0080,
			4	DOMAIN_USEODBC		= 0x0100,
			5	DOMAIN_USELDAP		= 0x0200,
			6	DOMAIN_USECOM 		= 0x0400,
			7	DOMAIN_USELDAPGRP	= 0x0800,
			8	DOMAIN_USECLIENTS	= 0x1000,
			9	DOMAIN_USESSL		= 0x2000,
			10	DOMAIN_USECRAM		= 0x4000,
			11	DOMAIN_USERSASECURID	= 0x8000L,
		}
	 */
	public class IMailSrvProvider : MailSrvProvider
	{
		private const string IMAIL_PATH = @"SOFTWARE\Ipswitch\IMail";
		//HKEY_LOCAL_MACHINE\SOFTWARE\Ipswitch\IMail\Global

		private const string IMAIL_VERSION_PATH = @"SOFTWARE\Ipswitch\IMail\Global";
		//The value "Version" of the string type contains the product version, for example: "7.05".

		[DllImport("Netapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		static extern int NetApiBufferFree(IntPtr Buffer);

		/// <summary>
		/// Level 0 is requested and only the return code is used. Any buffer the call allocates
		/// must be released with NetApiBufferFree, which DoCheckAccount does even when the call
		/// fails.
		/// </summary>
		[DllImport("Netapi32.dll", CharSet = CharSet.Unicode, SetLastError = true)]
		static extern int NetUserGetInfo(
			[MarshalAs(UnmanagedType.LPWStr)] string Servername,
			[MarshalAs(UnmanagedType.LPWStr)] string Username,
			uint level,
			ref IntPtr Buffer);

		public IMailSrvProvider()
			:base(MailSrvProviderFlags.ArchivedBackupStorage |
				MailSrvProviderFlags.AliasMigration |
				MailSrvProviderFlags.ExportAlias
				|MailSrvProviderFlags.PrimaryOnlyAllData
				)
		{

		}
		/// <summary>
		/// Reports installed only when the base key opens. Any registry exception is logged and
		/// treated as not installed.
		/// </summary>
		public override bool Installed
		{
			get
			{
                try
                {
                    using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(IMAIL_PATH))
                    {
                        if (rk != null)
                        {
                            return true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    MailLogger.HandleException(ex, false, true);
                }
                return false;
			}
		}

		public override string IdString
		{
			get { return "IMail"; }
		}

		public override string Version
		{
            get
            {
                return getVersion();
            }
		}

		/// <summary>
		/// Formats as IdString, " v." and Version; when getVersion returns null the text simply
		/// ends after "v.".
		/// </summary>
		public override string DisplayName
		{
			get
			{
				return String.Format("{0} v.{1}", this.IdString, this.Version);
			}
		}

        public override int Priotity
        {
            get
            {
                return HIGH_PRIORITY;
            }
        }
        /// <summary>
        /// Returns null when the Global key is absent or has no Version value. The cast throws if
        /// the value is stored as a non-string type.
        /// </summary>
        private static string getVersion()
        {
            using (RegistryKey rk = Registry.LocalMachine.OpenSubKey(IMAIL_VERSION_PATH))
            {
                if (rk!=null)
                {
                    return (string)rk.GetValue(@"Version");
                }
                return null;
            }
        }
        public override void CloseObjects()
        {

        }

        private string getDomainRegPath()
        {
            return IMAIL_PATH + @"\Domains";
        }
        private string getDomainRegPath(string domain)
        {
            return this.getDomainRegPath() + @"\" + domain;
        }
        private string getMailAccountRegPath(CMailAccount MailAccount)
        {
            // Builds Domains\<domain>\Users\<user>. DoCheckAccount uses it as the fallback
            // existence test when neither flag bit is set.
            return this.getDomainRegPath(MailAccount.DomainName) + $@"\Users\{MailAccount.UserNameWithoutDomain}";
        }
        private string getDefaultUserDir(CMailAccount MailAccount)
        {
            using (RegistryKey domain = Registry.LocalMachine.OpenSubKey(this.getDomainRegPath(MailAccount.DomainName)))
            {
                if (domain != null)
                {
                    // A missing TopDir defaults to an empty string, so both a missing and an empty
                    // value end in the null return below.
                    string dir = domain.GetValue(@"TopDir", string.Empty) as string;
                    if (!string.IsNullOrEmpty(dir))
                    {
                        return Path.Combine(dir, @"users\" + MailAccount.UserNameWithoutDomain);
                    }
                }
            }
            return null;
        }
        /// <summary>
        /// Returns false instead of throwing; every failure, including a missing domain key (null
        /// reference on GetValue), is caught and logged at debug level.
        /// </summary>
        private bool readOdbcInfo(string domain, out string Dsn, out string TableName)
        {
            Dsn = TableName = null;
            MailLogger.Debug("IMailsrvprovider load users read odbc settings");
            try
            {
                using (RegistryKey domainreg = Registry.LocalMachine.OpenSubKey(this.getDomainRegPath(domain)))
                {
                    object oDLL = domainreg.GetValue(@"AuthDatabaseDLL");
                    if (oDLL == null) throw new Exception("Can not get AuthDatabaseDLL value!");
                    string sDLL = (string)oDLL;
                    // The value is split on '*': field 1 is the DSN and optional field 2 the
                    // table. With no table field the domain name is used, and dots and hyphens
                    // become underscores. For example, domain "a-b.c" becomes table "a_b_c".
                    string[] odbc = sDLL.Split('*');
                    if (odbc.Length <=1) throw new Exception("Invalid AuthDatabaseDLL format");
                    Dsn = odbc[1];
                    if (odbc.Length > 2) TableName = odbc[2]; else TableName = domain;

                    TableName = TableName.Replace(".", "_").Replace("-", "_");
                    return true;
                }
            }catch (Exception ex)
            {
                MailLogger.Debug("IMailsrvprovider::ReadOdbcInfo", ex.ToString());
            }
            return false;
        }
        class UserInfo
        {
            public string UserName;
            public string Password;
            public string DomainDir;
        }
        /// <summary>
        /// Returns null when the ODBC settings cannot be read or no row matches. Connection and
        /// query exceptions are not caught here and reach the caller.
        /// </summary>
        private UserInfo readUserFromOdbc(CMailAccount MailAccount)
        {
            string dsn, tablename;
            if (readOdbcInfo(MailAccount.DomainName, out dsn, out tablename))
            {
                using (OdbcConnection odbc = new OdbcConnection("DSN=" + dsn))
                {
                    odbc.Open();
                    try
                    {
                        // The table name cannot be a bound parameter, so it is concatenated. The
                        // user id is bound through the positional ? marker.
                        OdbcCommand cmd = new OdbcCommand(@"SELECT userid, password, mailaddr, USERDIR  FROM "+ tablename +@" where userid=?", odbc);
                        cmd.Parameters.AddWithValue("@userid", MailAccount.UserNameWithoutDomain ?? string.Empty);
                        OdbcDataReader odbr = cmd.ExecuteReader();
                        // Only the first matching row is used.
                        if (odbr.Read())
                        {
                            UserInfo ui = new UserInfo();
                            ui.UserName = odbr.IsDBNull(0) ? null : odbr.GetString(0);
                            ui.Password = odbr.IsDBNull(1) ? null : odbr.GetString(1);
                            ui.DomainDir = odbr.IsDBNull(3) ? null : odbr.GetString(3);
                            // A null or empty USERDIR falls back to the TopDir-based directory,
                            // which may itself be null.
                            if (ui.DomainDir == null || ui.DomainDir == string.Empty) ui.DomainDir = getDefaultUserDir(MailAccount);
                            return ui;
                        }
                    }
                    finally
                    {
                        odbc.Close();
                    }
                }
            }
            return null;
        }

        private int readFlagValue(RegistryKey IMail)
        {
            object oValue = IMail.GetValue("Flags");
            int value =  0;
            if (oValue != null) value= (int) oValue;
            // Only the low 12 bits hold the domain flags listed above; the checks below test
            // single bits, so other flags set alongside do not change the branch taken.
            return value & 0xFFF; //select size of flag 12 bit
        }

        /// <summary>
        /// The bits are tested in a fixed order, so a domain with both DOMAIN_LOCAL and
        /// DOMAIN_PREAUTH set is checked as local. A missing domain key returns false.
        /// </summary>
        protected override bool DoCheckAccount(CMailAccount MailAccount)
        {
            using (RegistryKey IMail = Registry.LocalMachine.OpenSubKey(this.getDomainRegPath(MailAccount.DomainName)))
            {
                if (IMail != null)
                {
                    int auth = readFlagValue(IMail);
                    if ((auth & 0x10) != 0)// DOMAIN_LOCAL
                    {
                        IntPtr buff = IntPtr.Zero;
                        int result = IMailSrvProvider.NetUserGetInfo(MailAccount.DomainName, MailAccount.UserNameWithoutDomain, 0, ref buff);
                        if (buff != IntPtr.Zero) NetApiBufferFree(buff);
                        // Only result code 2221 counts as the account not existing; any other
                        // result, including other failures, is reported as existing.
                        return (result != 2221);
                    }
                    if ((auth & 0x20) != 0) // DOMAIN_PREAUTH
                    {
                        return (readUserFromOdbc(MailAccount) != null);
                    }
                    // With neither auth bit set, the account exists only if its Users registry key
                    // exists. The unknown-flag message is logged only when that key is missing.
                    using (RegistryKey userIMail = Registry.LocalMachine.OpenSubKey(this.getMailAccountRegPath(MailAccount)))
                    {
                        if (userIMail != null)
                        {
                            return true;
                        }
                        ForeignMigratorCore.Logger.Logger.Debug("IMail::DoCheckAccount. Unknown Flag value:" + auth.ToString());
                    }
                }
            }
            return false;
        }
        /// <summary>
        /// Only DOMAIN_PREAUTH switches the directory source; all other flag values, DOMAIN_LOCAL
        /// included, use the TopDir path.
        /// </summary>
        protected override void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
        {
            
            using (RegistryKey IMail = Registry.LocalMachine.OpenSubKey(this.getDomainRegPath(MailAccount.DomainName)))
            {
                if (IMail != null)
                {
                    int auth = this.readFlagValue(IMail);
                    string userdir = string.Empty;
                    if ((auth & 0x20) != 0)// DOMAIN_PREAUTH
                    {
                        UserInfo ui = this.readUserFromOdbc(MailAccount);
                        // When no ODBC row is found, userdir stays empty. Directory.Exists then
                        // fails and the path is only logged, so nothing is backed up and no error
                        // is raised.
                        if (ui != null) { userdir = ui.DomainDir; }
                    }
                    else
                    {
                        userdir = this.getDefaultUserDir(MailAccount);
                    }
                    if (userdir != null && Directory.Exists(userdir))
                    {
                        int nmsg = 0, nerr=0;
                        this.readUserMsgFolder(userdir, null, ref nmsg,ref nerr,  MailAccount, Dumper);
                        LogMessageCount(nmsg, MailAccount);
                        // The error is raised only after the whole folder tree was read and the
                        // message count was logged, so partial results are still written.
                        if (nerr>0)
                            throw new MailSrvProviderException(Translator.Format("ERR_ACOUNT_HAS_ERROR", MailAccount.DisplayName));
                    }else
                    {
                        MailLogger.Debug(string.Format("User path '{0}' not found!", userdir));
                    }
                }
            }
        }
        /// <summary>
        /// Bit 0 maps to SEEN and bit 1 to UNREAD; all other bits are dropped. For example, 3
        /// yields both flags and 4 yields none.
        /// </summary>
        private CIMAP4MailMessageFlags intToMailMessageFlags(int imapFlags)
        { 
            CIMAP4MailMessageFlags flags = 0;
            if ((imapFlags & 0x1) != 0) flags = flags | CIMAP4MailMessageFlags.MSG_FLAG_SEEN;
            if ((imapFlags & 0x2) != 0) flags = flags | CIMAP4MailMessageFlags.MSG_FLAG_UNREAD;
            return flags;
        }
        /// <summary>
        /// Reads the .mbx files in this folder first, then recurses into subfolders, sharing the
        /// same message and error counters. A failure in one mailbox file adds one error and moves
        /// on to the next file.
        /// </summary>
        private void readUserMsgFolder(string Folder, string imapPath, ref int MsgCount, ref int ErrCount, CMailAccount MailAccount, MailBackupWriter Dumper)
        {
            MailLogger.Debug(string.Format("Read user folder {0}", Folder));
            string[] Mbxs = Directory.GetFiles(Folder, "*.mbx");
            foreach (string Mbx in Mbxs)
            {
                // Called once per mailbox file, not once per message.
                MailSrvProvider.CheckBreak();
                try
                {
                    // A missing .uid companion file throws here and is counted as one error for
                    // that mailbox.
                    using (FileStream idx = new FileStream(Path.ChangeExtension(Mbx, ".uid"), FileMode.Open, FileAccess.Read))
                    {
                        byte[] lBuff = new byte[4];
                        idx.Read(lBuff, 0, lBuff.Length);
                        // The first 4 bytes hold the record count, and the records are the last
                        // count×48 bytes of the file. For example, length 1000 and count 20 put
                        // the first record at 40, leaving 960 bytes, which is 20 whole records. A
                        // negative count leaves the position after the header and the mailbox is
                        // skipped. A count of 0 seeks to the end.
                        int nMessages = BitConverter.ToInt32(lBuff, 0);
                        if (nMessages >= 0)
                        {
                            idx.Position = idx.Length - nMessages * 48;
                        }
                        MailLogger.Debug(string.Format("Index file for {0}: Length={1}, Count={2}, Position={3}", Mbx, idx.Length, nMessages, idx.Position));
                        if (nMessages > 0)
                        {
                            if ((idx.Length - idx.Position) % 48 != 0)
                                throw new Exception("Invalid index file length");
                            using (FileStream mbx = new FileStream(Mbx, FileMode.Open, FileAccess.Read))
                            {
                                byte[] rBuff = new byte[48];
                                int rRead = idx.Read(rBuff, 0, rBuff.Length);
                                // The next record is read before the current message is written,
                                // because a message's length is the next record's offset minus its
                                // own.
                                while (rRead == rBuff.Length)
                                {
                                    try
                                    {
                                        // Record layout as read here: bytes 0–3 index, 4–7 byte
                                        // offset into the .mbx, 8–11 uid and 20–23 flag bits; the
                                        // other bytes are not read.
                                        int offset = BitConverter.ToInt32(rBuff, 4);
                                        int index = BitConverter.ToInt32(rBuff, 0);
                                        uint uid = BitConverter.ToUInt32(rBuff, 8);

                                        int count = offset;

                                        int imapFlags = BitConverter.ToInt32(rBuff, 20);
                                        rRead = idx.Read(rBuff, 0, rBuff.Length);
                                        if (rRead == rBuff.Length)
                                        {
                                            count = BitConverter.ToInt32(rBuff, 4) - offset;
                                        }
                                        else
                                        {
                                            // The last message runs to the end of the mailbox. For
                                            // example, offsets 0 and 1200 in a 2000-byte file give
                                            // lengths 1200 and 800.
                                            count = (int)mbx.Length - offset;
                                        }
                                        if (count > 0)
                                        {
                                            // Counted before reading, so a failure below reports
                                            // this message's 1-based number to
                                            // LogReadMessageFailed.
                                            MsgCount++;
                                            mbx.Position = offset;
                                            byte[] msg = new byte[count];
                                            // If fewer bytes are read than requested, only the
                                            // bytes actually read are saved.
                                            int rmsg = mbx.Read(msg, 0, msg.Length);
                                            MailMessage message = new MailMessage(uid.ToString());
                                            if (imapPath != null) message.SetFolderName(imapPath);
                                            message.MailMessageFlags = intToMailMessageFlags(imapFlags);
                                            message.BodyPath = Dumper.SaveMailMessageBodyFromStream(MailAccount, new MemoryStream(msg, 0, rmsg));
                                            Dumper.DumpMessage(message);
                                        }
                                        else
                                        {
                                            MailLogger.Debug(string.Format("Invalid message len. Index={0}, Uid={1}, offset={2}, size={3}", index, uid, offset, count));
                                        }
                                    }
                                    catch (Exception ee)
                                    {
                                        // Since the next record was already read, a failing
                                        // message is skipped and the loop continues with the
                                        // following one.
                                        ErrCount++;
                                        MailLogger.Debug("IMailsrvprovider::DoBackupMessages", ee.ToString());
                                        this.LogReadMessageFailed(MsgCount, MailAccount);
                                    }
                                }
                            }
                        }
                    }
                }
                catch (Exception e)
                {
                    ErrCount++;
                    MailLogger.Debug(e.ToString());
                    MailLogger.Info(e.Message);
                }
            }
            string[] Folders = Directory.GetDirectories(Folder);
            foreach (string subFolder in Folders)
            {
                // Top-level mailboxes get no folder name. A subfolder "Sent" becomes "Sent", and
                // its child "Old" becomes "Sent\Old" through Path.Combine.
                if (imapPath == null)
                {
                    this.readUserMsgFolder(subFolder, Path.GetFileName(subFolder), ref MsgCount, ref ErrCount, MailAccount, Dumper);
                }
                else
                {
                    this.readUserMsgFolder(subFolder, Path.Combine(imapPath, Path.GetFileName(subFolder)), ref MsgCount, ref ErrCount, MailAccount, Dumper);
                }
            }
        }
    }
}
