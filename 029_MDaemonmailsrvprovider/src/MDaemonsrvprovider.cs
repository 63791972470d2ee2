/*
 * Backs up mailboxes from a mail server whose user database is reached through COM objects
 * resolved by ProgID. The constructor resolves the four COM types once into static fields shared
 * by all instances, and Installed reports whether they were found. DoBackupMessages asks
 * getMailAccountDir for the account's mail directory. loadMessages then walks that directory and
 * its *.IMAP subfolders, using each folder's Imap.mrk, read by loadImapFlags, to set IMAP flags on
 * every .msg file handed to the backup writer. Per-message errors are counted and turned into one
 * exception at the end.
 */
using System;
using System.Collections;
using System.IO;
using MailMsgMigrMng;
using System.Reflection;

namespace MDaemonmailsrvprovider
{
	public class MDaemonsrvprovider : MailSrvProvider
	{
		/// <summary>
		/// Only its length is used: it caps how many leading bytes of each 36-byte flag record are
		/// read as a file name.
		/// </summary>
		private const string m_maxFilename = "md5000000000000038.msg";

        /// <summary>
        /// Static, so the resolved types are shared by all instances; a null m_users makes the next
        /// constructor call try the lookup again.
        /// </summary>
        private static Type m_users = null;
        private static Type m_userInfo = null;
        private static Type m_listInfo = null;
        private static Type m_listMemberInfo = null;

		public MDaemonsrvprovider()
             : base(MailSrvProviderFlags.AllowBackup | MailSrvProviderFlags.AllowRestore | MailSrvProviderFlags.DisableCheckAccount)
		{
            if (m_users == null)
            {
                m_users = Type.GetTypeFromProgID("MDUserCOM.MDUser");
                m_userInfo = Type.GetTypeFromProgID("MDUserCOM.MDUserInfo");
                m_listInfo = Type.GetTypeFromProgID("MDUserCOM.MDList");
                m_listMemberInfo = Type.GetTypeFromProgID("MDUserCOM.MDListMember");
            }
		}

		public override bool Installed
		{
            // True only when every ProgID resolved in the constructor.
            get { return m_users != null && m_userInfo != null && m_listInfo != null && m_listMemberInfo != null; }
        }

		public override string IdString
		{
			get { return "MDaemon"; }
		}

		public override string Version
		{
			get { return "x.x"; }
		}

		public override string DisplayName
		{
			get { return string.Format("{0} v.{1}", this.IdString, this.Version); }
		}

        public override int Priotity
        {
            get
            {
                return HIGH_PRIORITY;
            }
        }

        public override void CloseObjects()
        {

        }

        /// <summary>
        /// Each call creates a fresh COM instance and requires LoadUserDll to return true before
        /// any lookup; otherwise it throws, which aborts the calling check or backup.
        /// </summary>
        private object getUsersObject()
        {
            object obj = Activator.CreateInstance(m_users);
            bool result = (bool)obj.GetType().InvokeMember("LoadUserDll", BindingFlags.InvokeMethod, null, obj, null);
            if (!result) {
                throw new MailSrvProviderException("Load user dll failed!");
            }
            return obj;
        }

        protected override bool DoCheckAccount(CMailAccount MailAccount)
        {
            object obj = getUsersObject();
            // GetByEmail returns the user's index, or -1 when no user has that full user@domain
            // address.
            int userIndex = (int)obj.GetType().InvokeMember("GetByEmail", BindingFlags.InvokeMethod, null, obj, new object[]{ MailAccount.UserNameWithDomain});
            if (userIndex != -1)
            {
                // GetFree is called with the found index before returning, the same step
                // getMailAccountDir takes after reading user data.
                obj.GetType().InvokeMember("GetFree", BindingFlags.InvokeMethod, null, obj, new object[] { userIndex });
                return true;
            }
            return false;
        }

        /// <summary>
        /// Returns null when the address is unknown, and also when MailDir is not a string, since
        /// the value is read with as.
        /// </summary>
        private string getMailAccountDir(CMailAccount MailAccount)
        {
            object obj = getUsersObject();
            int userIndex = (int)obj.GetType().InvokeMember("GetByEmail", BindingFlags.InvokeMethod, null, obj, new object[] { MailAccount.UserNameWithDomain });
            if (userIndex != -1)
            {
                object objUserInfo = Activator.CreateInstance(m_userInfo);
                // InitUserInfo must run on the new info object before GetUserInfo fills it for the
                // found index.
                obj.GetType().InvokeMember("InitUserInfo", BindingFlags.InvokeMethod, null, obj, new object[] { objUserInfo });
                obj.GetType().InvokeMember("GetUserInfo", BindingFlags.InvokeMethod, null, obj, new object[] { userIndex, objUserInfo });
                string dir = m_userInfo.InvokeMember("MailDir", BindingFlags.GetProperty, null, objUserInfo, null) as string;

                obj.GetType().InvokeMember("GetFree", BindingFlags.InvokeMethod, null, obj, new object[] { userIndex });
                return dir;
            }

            return null;
        }

        protected override void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
        {
            string mailboxDir = getMailAccountDir(MailAccount);
            // A missing, empty or nonexistent directory is reported as an account exception
            // instead of an empty backup.
            if (mailboxDir != null && mailboxDir != string.Empty & Directory.Exists(mailboxDir)) {
                int errCount = 0;
                int msgCount=0;
                try
                {
                    // Passing null as the IMAP path marks the top level, whose messages go into
                    // INBOX.
                    this.loadMessages(MailAccount, null, Dumper, mailboxDir, ref msgCount, ref errCount);
                }
                catch (Exception ex)
                {
                    // An exception escaping the walk counts as one more error, so the count is
                    // still logged and the final exception still follows.
                    MailLogger.HandleException(ex, false, true);
                    errCount++;
                }
                LogMessageCount(msgCount, MailAccount);
                // Any failed message or aborted walk fails the whole account, after whatever was
                // already dumped.
                if (errCount > 0)
                {
                    throw new MailSrvProviderException(Translator.Format("ERR_ACOUNT_HAS_ERROR", MailAccount));
                }
            }
            else
            {
                throw new MailSrvProviderAccounException(string.Format("Mailbox {0} path not found!", MailAccount.DisplayName));
            }
        }

        /// <summary>
        /// Maps each lowercased file name to the flag byte at offset 23 of its record; on a read
        /// error the exception is logged and the names gathered so far are returned.
        /// </summary>
        private Hashtable loadImapFlags(string path)
        {
            Hashtable flags = new Hashtable();

            path = Path.Combine(path, "Imap.mrk");
            // The flag file is read backwards from the end: `recordCount` is the number of whole
            // 36-byte records, and the start is moved past any leading bytes that do not form a
            // full record. For example, a length of 80 gives 2 records and a start offset of 8.
            if (File.Exists(path))
            {
                try
                {
                    using (FileStream fs = new FileStream(path, FileMode.Open, FileAccess.Read))
                    {
                        int messageMarkRecordSize = 36;
                        byte[] buffer = new byte[messageMarkRecordSize];
                        // A file of one record or less yields an empty table.
                        if (fs.Length > messageMarkRecordSize)
                        {
                            long recordCount = fs.Length / messageMarkRecordSize;
                            fs.Position = fs.Length - recordCount * messageMarkRecordSize;
                            while (fs.Read(buffer, 0, messageMarkRecordSize) == messageMarkRecordSize)
                            {
                                string filename = string.Empty;
                                // The name ends at the first zero byte or at the constant's
                                // length, whichever comes first.
                                for (int i = 0; i < m_maxFilename.Length; i++)
                                {
                                    if (buffer[i] == 0)
                                    {
                                        break;
                                    }
                                    filename += Convert.ToChar(buffer[i]);
                                }
                                filename = filename.ToLower();
                                // When a name repeats, the first record read, the one nearest the
                                // start of the file, wins.
                                if (!flags.ContainsKey(filename))
                                {
                                    flags.Add(filename, buffer[23]);
                                }
                            }
                        }
                    }
                }
                catch (Exception ex)
                {
                    MailLogger.HandleException(ex, false, true);
                }
            }

            return flags;
        }

        /// <summary>
        /// Each tested bit adds one flag and other bits are ignored; for example 10 (bits 2 and 8)
        /// gives Seen and Answered, and 0 gives MessageNone.
        /// </summary>
        private CIMAP4MailMessageFlags getImapFlagsFromByte(byte flag)
        {
            CIMAP4MailMessageFlags imapFlags = CIMAP4MailMessageFlags.MessageNone;

            if ((flag & 2) != 0)
            {
                imapFlags |= CIMAP4MailMessageFlags.MessageSeen;
            }
            if ((flag & 8) != 0) {
                imapFlags |= CIMAP4MailMessageFlags.MessageAnswered;
            }
            if ((flag & 16) != 0) {
                imapFlags |= CIMAP4MailMessageFlags.MessagePflagged;
            }
            if ((flag & 32) != 0) {
                imapFlags |= CIMAP4MailMessageFlags.MessageDraft;
            }
            return imapFlags;
        }

        /// <summary>
        /// Recurses through the folder tree, sharing msgCount and errCount by reference so the
        /// totals cover every level.
        /// </summary>
        private void loadMessages(CMailAccount MailAccount, string imapPath, MailBackupWriter Dumper, string path, ref int msgCount, ref int errCount)
        {
            MailLogger.Debug("Read folder " + path);
            Hashtable imapFlags = loadImapFlags(path);
            string[] files = Directory.GetFiles(path, "*.msg");
            foreach (string filename in files) {
                // Counted before the attempt, so failed messages are included and the number
                // logged on failure is the message's position across the whole walk.
                msgCount++;
                CheckBreak();
                try
                {
                    // The file name without its .msg extension is passed to the MailMessage
                    // constructor.
                    MailMessage msg = new MailMessage(Path.GetFileNameWithoutExtension(filename));
                    if (imapPath == null)
                    {
                        msg.SetFolderName("INBOX");
                    }
                    else
                    {
                        msg.SetFolderName(imapPath);
                    }

                    // Lookup uses the lowercased name with extension, matching the keys built by
                    // loadImapFlags; messages with no record keep their default flags.
                    if (imapFlags.ContainsKey(Path.GetFileName(filename).ToLower()))
                    {
                        msg.MailMessageFlags = getImapFlagsFromByte((byte)imapFlags[Path.GetFileName(filename).ToLower()]);
                    }

                    msg.BodyPath = Dumper.SaveMailMessageBodyFromFile(MailAccount, filename);
                    Dumper.DumpMessage(msg);
                }
                catch (Exception ex)
                {
                    // The failure is logged and counted, and the loop goes on with the next file.
                    this.LogReadMessageFailed(msgCount, MailAccount);
                    MailLogger.Debug("MDaemonsrvprovider::loadMessages", ex.ToString());
                    errCount++;
                }
            }

            // Only subdirectories ending in .IMAP are treated as folders, and the folder name
            // keeps that suffix.
            string[] dirs = Directory.GetDirectories(path, "*.IMAP");
            foreach (string dir in dirs)
            {
                // Top-level folders, and any folder named inbox, go directly under INBOX; deeper
                // ones nest under the parent path. For example, Work.IMAP holding Old.IMAP gives
                // INBOX\Work.IMAP and then INBOX\Work.IMAP\Old.IMAP with the Windows separator.
                if (imapPath == null || string.Compare(Path.GetFileName(dir), "inbox", true) == 0)
                {
                    loadMessages(MailAccount, Path.Combine("INBOX", Path.GetFileName(dir)), Dumper, dir, ref msgCount, ref errCount);
                }
                else
                {
                    loadMessages(MailAccount, Path.Combine(imapPath, Path.GetFileName(dir)), Dumper, dir, ref msgCount, ref errCount);
                }
            }
        }
	}
}
