/*
 * Backs up and restores mail for accounts on a MailEnable server by reading and writing its
 * on-disk mail store, whose location comes from registry values under the local machine hive.
 * Installation and account checks go through a COM mailbox object, created from a ProgID and
 * driven by late-bound reflection calls. Backup walks the account's folder tree recursively and
 * turns each .mai file into a message carrying its folder path and any flags read from that
 * folder's _index.xml. Restore writes message bodies into folders under the account.
 * RegisterRestoredMessages runs afterwards: it deletes the index files, then lists and selects
 * every folder through an IMAP provider and writes flag values into each folder's _index.xml.
 */
using System;
using System.IO;
using System.Reflection;
using System.Xml;
using System.Collections.Specialized;
using System.Collections.Generic;
using MailMsgMigrMng;
using ForeignMigratorCore;

namespace MailEnablemailsrvprovider
{
    public sealed class MailEnableSrvProvider : MailSrvProvider
    {
        /// <summary>
        /// Registry key read for the version values, the "Data Directory" value and the fallback
        /// "Mail Root" value.
        /// </summary>
        const string MAIL_ENABLE_PATH = @"SOFTWARE\Mail Enable\Mail Enable";
        /// <summary>
        /// Connector key that is tried first for the mail root path.
        /// </summary>
        const string MAIL_ENABLE_MAIL_ROOT = @"SOFTWARE\Mail Enable\Mail Enable\connectors\sf";
        /// <summary>
        /// Maps lowercase top-level folder names to the folder path recorded in backups; a null
        /// value means the folder is skipped entirely (see the static constructor).
        /// </summary>
        static readonly Dictionary<string, string> s_predifinedImapFoldersMapping = new Dictionary<string, string>();
        /// <summary>
        /// Late-bound COM type for the mailbox object; it is null when the ProgID is not
        /// registered, and Installed relies on that.
        /// </summary>
        Type mailboxClass;

        /// <summary>
        /// The flags declare support for backup, restore and account checking, matching the three
        /// Do* overrides below.
        /// </summary>
        public MailEnableSrvProvider()
            : base(MailSrvProviderFlags.BackupMessages | MailSrvProviderFlags.RestoreMessages | MailSrvProviderFlags.CheckAccount)
        {
            // Without the throwOnError overload, GetTypeFromProgID returns null instead of
            // throwing when the ProgID is unknown.
            mailboxClass = Type.GetTypeFromProgID("MEAOPO.MailBox");
        }

        /// <summary>
        /// True only when the COM type resolved and one of the registry version values exists; any
        /// exception here, such as a registry access failure, is logged at debug level and reported
        /// as not installed.
        /// </summary>
        public override bool Installed
        {
            get
            {
                try
                {
                    if (mailboxClass == null) return false;
                    return getVersion() != null;
                }
                catch (Exception x)
                {
                    MailLogger.Debug("MailEnableSrvProvider::Installed", x.Message);
                }
                return false;
            }
        }

        public override String IdString
        {
            get { return "MailEnable"; }
        }

        public override String Version
        {
            get { return getVersion(); }
        }

        public override string DisplayName
        {
            get
            {
                // When no version value is found, Version is null and String.Format renders it as
                // empty, giving "MailEnable v.".
                return String.Format("{0} v.{1}", IdString, Version);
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
        /// Checks the values in a fixed order (Enterprise, then Professional, then plain "Version")
        /// and returns the first one present. It returns null when the key is missing, and the
        /// casts assume the values are strings.
        /// </summary>
        static private String getVersion()
        {
            using (Microsoft.Win32.RegistryKey key = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(MAIL_ENABLE_PATH))
            {
                if (key == null)
                    return null;
                Object ver = key.GetValue("Enterprise Version");
                if (ver != null)
                    return (String)ver;
                ver = key.GetValue("Professional Version");
                if (ver != null)
                    return (String)ver;
                return (String)key.GetValue("Version");
            }
        }

        /// <summary>
        /// Puts a fresh COM mailbox into a blank state (empty strings for host, postoffice and
        /// redirect address; -1 for redirect status, size and status). DoCheckAccount then lets
        /// setMailboxClass overwrite Postoffice and Mailbox before the lookup.
        /// </summary>
        private void resetMailboxClass(Object mb)
        {
            mailboxClass.InvokeMember("Host", BindingFlags.SetProperty, null, mb, new object[] { string.Empty });
            mailboxClass.InvokeMember("Postoffice", BindingFlags.SetProperty, null, mb, new object[] { string.Empty });
            mailboxClass.InvokeMember("RedirectAddress", BindingFlags.SetProperty, null, mb, new object[] { string.Empty });
            mailboxClass.InvokeMember("RedirectStatus", BindingFlags.SetProperty, null, mb, new object[] { -1 });
            mailboxClass.InvokeMember("Size", BindingFlags.SetProperty, null, mb, new object[] { -1 });
            mailboxClass.InvokeMember("Status", BindingFlags.SetProperty, null, mb, new object[] { -1 });
        }

        /// <summary>
        /// The domain goes into the COM Postoffice property and the bare user name into Mailbox.
        /// </summary>
        private void setMailboxClass(Object mb, string domain, string username)
        {
            mailboxClass.InvokeMember("Postoffice", BindingFlags.SetProperty, null, mb, new object[] { domain });
            mailboxClass.InvokeMember("Mailbox", BindingFlags.SetProperty, null, mb, new object[] { username });
        }

        private void setMailboxClass(Object mb, CMailAccount MailAccount)
        {
            setMailboxClass(mb, MailAccount.DomainName, MailAccount.UserNameWithoutDomain);
        }

        /// <summary>
        /// Creates a new COM instance on every call, so nothing is shared between checks; the
        /// account counts as existing only when GetMailBox returns exactly 1.
        /// </summary>
        protected override bool DoCheckAccount(CMailAccount MailAccount)
        {
            Object mb = Activator.CreateInstance(mailboxClass);
            resetMailboxClass(mb);
            setMailboxClass(mb, MailAccount);
            return (int)mailboxClass.InvokeMember("GetMailBox", BindingFlags.InvokeMethod, null, mb, null) == 1;
        }

        /// <summary>
        /// Static cache, so the registry is read at most once per process once a value has been
        /// found; a null result is not cached and is looked up again on the next access.
        /// </summary>
        private static string s_mailEnableMailRootPath;
        /// <summary>
        /// Prefers "Mail Root Directory" under the connector key. If that key is missing it falls
        /// back to "Mail Root" under the main key, and it throws a connect exception only when
        /// neither key exists.
        /// </summary>
        private string mailEnableMailRootPath
        {
            get
            {
                if (s_mailEnableMailRootPath == null)
                {
                    using (Microsoft.Win32.RegistryKey meMailRootKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(MAIL_ENABLE_MAIL_ROOT))
                    {
                        if (meMailRootKey != null)
                        {
                            s_mailEnableMailRootPath = (String)meMailRootKey.GetValue("Mail Root Directory");
                        }
                        else
                        {
                            using (Microsoft.Win32.RegistryKey meRootKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(MAIL_ENABLE_PATH))
                            {
                                if (meRootKey != null)
                                {
                                    s_mailEnableMailRootPath = (String)meRootKey.GetValue("Mail Root");
                                }
                                else
                                {
                                    throw new MailSrvProviderConnectException("Can not get Mail root path");
                                }
                            }
                        }
                    }
                }
                return s_mailEnableMailRootPath;
            }
        }

        private static string s_mailEnableDataPath;
        /// <summary>
        /// Returns null when the key or the value is missing; getMailAccountFolder then leaves a
        /// relative mail root unchanged.
        /// </summary>
        private string mailEnableDataPath
        {
            get
            {
                if (s_mailEnableDataPath == null)
                {
                    using (Microsoft.Win32.RegistryKey meKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(MAIL_ENABLE_PATH))
                    {
                        s_mailEnableDataPath = meKey == null ? null : (String)meKey.GetValue("Data Directory");
                    }
                }
                return s_mailEnableDataPath;
            }
        }

        /// <summary>
        /// Null, empty or "Inbox" in any case all map to the Inbox directory, which must already
        /// exist. Any other folder is created on demand. A name containing "/", such as
        /// "Archive/Old", becomes nested directories because Path.Combine keeps the alternate
        /// separator.
        /// </summary>
        private string getMailAccountBoxFolder(CMailAccount mailAccount, string folderName)
        {
            bool isInbox = string.IsNullOrEmpty(folderName) || folderName.Equals("Inbox", StringComparison.OrdinalIgnoreCase);
            string accountFolder = getMailAccountFolder(mailAccount);
            string folder  = Path.Combine(accountFolder, isInbox ? "Inbox" : folderName);
            // The containment check runs before any directory is created. A name like "..\other"
            // resolves outside the account and throws, and so does a rooted name, because
            // Path.Combine then returns that name unchanged.
            if (!isInsideFolder(accountFolder, folder))
            {
                throw new MailSrvProviderAccounException(string.Format("Mail folder {0} for mailbox {1} is outside of the mail account folder", folderName, mailAccount.DisplayName));
            }
            if (!Directory.Exists(folder))
            {
                if (isInbox)
                {
                    throw new MailSrvProviderAccounException(string.Format("Mail account folder {0} for mailbox {1} not found", folder, mailAccount.DisplayName));
                }
                else
                {
                    Directory.CreateDirectory(folder);
                }
            }
            return folder;
        }

        private static bool isInsideFolder(string baseFolder, string path)
        {
            string basePath = Path.GetFullPath(baseFolder).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) + Path.DirectorySeparatorChar;
            string fullPath = Path.GetFullPath(path);
            return fullPath.StartsWith(basePath, StringComparison.OrdinalIgnoreCase);
        }

        private string getMailAccountFolder(CMailAccount MailAccount)
        {
            String mr = mailEnableMailRootPath;
            if ((mr.StartsWith(@"\") && !mr.StartsWith(@"\\")) || !Path.IsPathRooted(mr))
            {
                String data = mailEnableDataPath;
                if (data != null)
                {
                    if (mr.StartsWith(@"\"))
                        mr = mr.Substring(1);
                    mr = Path.Combine(data, mr);
                }
            }
            mr = Path.Combine(mr, MailAccount.DomainName);
            mr = Path.Combine(mr, "MAILROOT");
            mr = Path.Combine(mr, MailAccount.UserNameWithoutDomain);
            return mr;
        }

        /// <summary>
        /// Builds a map from each ELEMENT's ID attribute (the message file name with extension) to
        /// the text inside its FLAGSTATUS. A missing index gives an empty map, and a read error is
        /// logged and returns whatever was collected before it.
        /// </summary>
        private StringDictionary loadMessageFlags(string path)
        {
            StringDictionary ret = new StringDictionary();
            path = Path.Combine(path, "_index.xml");
            if (File.Exists(path))
                    try
                    {
                        using (StreamReader reader = new StreamReader(path))
                        {
                            XmlTextReader xml = new XmlTextReader(reader);
                            // A null resolver stops the reader from fetching external DTDs or
                            // entities referenced by the index file.
                            xml.XmlResolver = null;
                            string messageid = null;
                            bool isflags = false;

                            while (xml.Read())
                            {
                                if (xml.NodeType == XmlNodeType.Element)
                                {
                                    // Every element start clears the flag state, so only text that
                                    // directly follows a FLAGSTATUS start tag is collected.
                                    isflags = false;

                                    if (xml.Name == "ELEMENT")
                                    {
                                        messageid = xml.GetAttribute("ID"); // message file name
                                    }
                                    if (xml.Name == "FLAGSTATUS")
                                    {
                                        isflags = true;
                                    }
                                }
                                else if (xml.NodeType == XmlNodeType.EndElement)
                                {
                                    if (xml.Name == "ELEMENT")
                                    {
                                        // Clearing the id at the end of ELEMENT means a FLAGSTATUS
                                        // outside any ELEMENT is ignored.
                                        messageid = null;
                                    }
                                }
                                else if (xml.NodeType == XmlNodeType.Text)
                                {
                                    if (isflags && messageid != null)
                                    {
                                        if (ret.ContainsKey(messageid))
                                        {
                                            // Several text nodes for one message are joined with
                                            // single spaces.
                                            ret[messageid] = ret[messageid] + " " + xml.Value;
                                        }
                                        else
                                        {
                                            ret.Add(messageid, xml.Value);
                                        }
                                    }
                                }
                            }
                        }
                    }
                    catch (Exception e)
                    {
                        MailLogger.IgnoreError(e);
                    }
            return ret;
        }

        /// <summary>
        /// Streams the index into _index.xml.new, copying every node except FLAGSTATUS, whose text
        /// is replaced from flags. Keys are looked up as the lowercase file name without extension.
        /// The new file is then swapped in through an .old file. A missing index makes the
        /// StreamReader throw, and the exception propagates after the finally block runs.
        /// </summary>
        private void saveMessageFlags(string path, StringDictionary flags)
        {
            path = Path.Combine(path, "_index.xml");
            try
            {
                using (StreamReader reader = new StreamReader(path))
                {
                    XmlTextReader xml = new XmlTextReader(reader);
                    xml.XmlResolver = null;
                    using (StreamWriter writer = new StreamWriter(path + ".new"))
                    {
                        XmlTextWriter xmlOut = new XmlTextWriter(writer);
                        while (xml.Read())
                        {
                            if (xml.NodeType == XmlNodeType.Element)
                            {
                                if (xml.Name == "ELEMENT")
                                {
                                    string messageid = xml.GetAttribute("ID");
                                    messageid = Path.GetFileNameWithoutExtension(messageid); // message file name
                                    messageid = messageid.ToLowerInvariant();

                                    xmlOut.WriteStartElement(xml.Name);
                                    xmlOut.WriteAttributes(xml, false);
                                    // An empty ELEMENT has no FLAGSTATUS child to rewrite, so it
                                    // is closed immediately.
                                    if (xml.IsEmptyElement)
                                    {
                                        xmlOut.WriteEndElement();
                                    }
                                    else
                                    {
                                        // Steps into the children and loops until the reader
                                        // reaches ELEMENT's end tag. WriteNode and Skip each
                                        // advance the reader past the node they handle, which is
                                        // what moves the loop forward.
                                        xml.Read();
                                        while (xml.NodeType != XmlNodeType.EndElement)
                                        {
                                            if (xml.Name == "FLAGSTATUS")
                                            {
                                                xmlOut.WriteStartElement(xml.Name);
                                                xmlOut.WriteAttributes(xml, false);
                                                if (flags.ContainsKey(messageid))
                                                {
                                                    xmlOut.WriteString(flags[messageid]);
                                                }
                                                else
                                                {
                                                    // The FLAGSTATUS element is still written, but left
                                                    // empty, when no flags are known for the message.
                                                    MailLogger.Debug(string.Format("No message #{0} flags in cache", messageid));
                                                }
                                                xmlOut.WriteEndElement();
                                                // Skip moves past the original FLAGSTATUS and its
                                                // old text, so the old value is dropped rather than
                                                // copied.
                                                xml.Skip();
                                            }
                                            else
                                            {
                                                xmlOut.WriteNode(xml, false);
                                            }
                                        }
                                        // Closes ELEMENT here; the outer Read then moves past the
                                        // original end tag without copying it a second time.
                                        xmlOut.WriteEndElement();
                                    }
                                }
                                else
                                {
                                    // Only the start tag is written for other elements; their end
                                    // tags arrive later as EndElement nodes and are copied by
                                    // WriteNode below. An empty element produces no EndElement
                                    // node, so it is closed at once.
                                    xmlOut.WriteStartElement(xml.Name);
                                    xmlOut.WriteAttributes(xml, false);
                                    if (xml.IsEmptyElement)
                                    {
                                        xmlOut.WriteEndElement();
                                    }
                                }
                            }
                            else
                            {
                                xmlOut.WriteNode(xml, false);
                            }
                        }
                    }
                }
                // File.Move throws when the destination exists, so a leftover .old file is deleted
                // before the swap.
                if (File.Exists(path + ".old"))
                    File.Delete(path + ".old");
                File.Move(path, path + ".old");
                File.Move(path + ".new", path);
            }
            finally
            {
                // Runs on success and failure alike, removing the backup copy and any unfinished
                // .new file.
                if (File.Exists(path + ".old"))
                    File.Delete(path + ".old");
                if (File.Exists(path + ".new"))
                    File.Delete(path + ".new");
            }
        }

        /// <summary>
        /// Recursive, depth-first. msgCount is incremented before each attempt, so a failure is
        /// logged with that message's ordinal. A failing message is counted in errCount, and the
        /// loop moves on to the next file.
        /// </summary>
        private void backupMessageFolder(CMailAccount MailAccount
            , MailBackupWriter Dumper
            , string path
            , string imapPath
            , ref int msgCount
            , ref int errCount)
        {
            MailLogger.Debug("Read folder content", path);
            StringDictionary flags = loadMessageFlags(path);
            foreach (string file in Directory.GetFiles(path, "*.mai"))
            {
                msgCount++;
                CheckBreak();
                try
                {
                    // The message id is the file name without ".mai".
                    MailMessage mail = new MailMessage(Path.GetFileNameWithoutExtension(file));

                    mail.BodyPath = Dumper.SaveMailMessageBodyFromFile(MailAccount, file);
                    mail.SetFolderName(imapPath);
                    // This matches the keys built by loadMessageFlags, which use the file name
                    // including its extension.
                    if (flags.ContainsKey(Path.GetFileName(file)))
                    {
                        mail.MailMessageFlagsFromString(flags[Path.GetFileName(file)]);
                    }
                    Dumper.DumpMessage(mail);
                }
                catch (Exception e)
                {
                    MailLogger.HandleException(e, false, true);
                    LogReadMessageFailed(msgCount, MailAccount);
                    MailLogger.Debug("MailEnableSrvProvider::DoBackupMessages", e.ToString());
                    errCount++;
                }
            }
            foreach (string folder in Directory.GetDirectories(path))
            {
                // The child IMAP path is joined with Path.Combine, so nested folders are recorded
                // as "Inbox\Sub".
                backupMessageFolder(MailAccount, Dumper, folder, Path.Combine(imapPath, Path.GetFileName(folder)), ref msgCount, ref errCount);
            }
        }

        /// <summary>
        /// Shared by all instances; getMessageFileName reads it, and it only advances when a
        /// generated file name is already taken.
        /// </summary>
        static int m_messageCount = 1;


        /// <summary>
        /// Only subdirectories of the account folder are scanned, so files lying directly in it are
        /// not backed up. Each top-level name is looked up in lowercase; a name mapped to null
        /// (contacts) is skipped, and unmapped names keep their original case.
        /// </summary>
        protected override void DoBackupMessages(CMailAccount MailAccount, MailBackupWriter Dumper)
        {
            int msgCount = 0;
            int errCount = 0;
            string boxHomeFolder = getMailAccountFolder(MailAccount);

            foreach (string folder in Directory.GetDirectories(boxHomeFolder))
            {
                string imapFolder = Path.GetFileName(folder);
                if (s_predifinedImapFoldersMapping.ContainsKey(imapFolder.ToLower()))
                {
                    imapFolder = s_predifinedImapFoldersMapping[imapFolder.ToLower()];
                }
                if (imapFolder != null) backupMessageFolder(MailAccount, Dumper, folder, imapFolder, ref msgCount, ref errCount);
            }

            LogMessageCount(msgCount, MailAccount);
            // Throws only after every folder has been processed and the count logged, so a single
            // failed message fails the whole account.
            if (errCount > 0)
                throw new MailSrvProviderException(Translator.Format("ERR_ACOUNT_HAS_ERROR", MailAccount));
        }

        /// <summary>
        /// The target folder comes from the message's folder path joined with "/". A message with a
        /// UID is written as that UID plus ".mai". Otherwise the first free "import{n}.mai" is
        /// used: if import1 and import2 exist, the message goes to import3.mai and its UID becomes
        /// "import3".
        /// </summary>
        protected override void DoRestoreMessage(CMailAccount mailAccount, MailMessage mailMessage, MailBackupReader mailBackupReader)
        {
            String boxFolder = getMailAccountBoxFolder(mailAccount, mailMessage.GetFolderName("/"));
            String file = null;
            if (mailMessage.HasUID)
            {
                file = Path.Combine(boxFolder, mailMessage.GetValidFileNameUID()) + ".mai";
            }
            else
            {
                file = Path.Combine(boxFolder, getMessageFileName());
                while (File.Exists(file))
                {
                    m_messageCount++;
                    file = Path.Combine(boxFolder, getMessageFileName());
                }
                mailMessage.UID = Path.GetFileNameWithoutExtension(file);
            }

            mailBackupReader.SaveMailMessageBodyToFile(mailMessage, file);
        }

        /// <summary>
        /// A failure to delete index files is logged but not thrown, and flag restoration still
        /// goes ahead. If CreateIMAPProvider returns null, nothing further happens.
        /// </summary>
        public override void RegisterRestoredMessages(CMailAccount mailAccount, StringDictionary flags)
        {
            String boxFolder = getMailAccountFolder(mailAccount);
            MailLogger.Debug("Removing mail account IMAP index files from " + boxFolder);
            try
            {
                ixvarel.FileUtils.DeleteAllFileEntiresFromTree(getMailAccountFolder(mailAccount), "_index.xml");
            }
            catch (Exception e)
            {
                string message = "Unable to remove some of mail account IMAP index files in " + boxFolder + ". Migrated messages will be inaccessible via IMAP ";
                MailLogger.Debug(message, e.ToString());
                MailLogger.Info(message, e.Message);
            }

            TCPmailsrvprovider.IMAP4MailSrvBackupProvider provider = (TCPmailsrvprovider.IMAP4MailSrvBackupProvider)CreateIMAPProvider();
            if (provider != null)
            {
                List<String> folders = provider.loadFolders(mailAccount);
                foreach (String folder in folders)
                {
                    // Turns the provider's delimiter placeholder into "/", so
                    // "Inbox<?FolderDelimiter?>Work" becomes "Inbox/Work" and maps to a nested
                    // directory.
                    string name = folder.Replace("<?FolderDelimiter?>", "/");
                    provider.SelectBox(mailAccount, name);
                    boxFolder = getMailAccountBoxFolder(mailAccount, name);
                    // The same flags dictionary is applied to every folder; each ELEMENT only
                    // receives flags whose key matches its lowercase file name without extension.
                    saveMessageFlags(boxFolder, flags);
                    String folderFile = Path.Combine(boxFolder, "_folder.xml");
                    if (File.Exists(folderFile))
                    {
                        File.Delete(folderFile);
                    }
                }
            }
        }

        /// <summary>
        /// Does not advance the counter; DoRestoreMessage advances it while the generated name
        /// already exists.
        /// </summary>
        private string getMessageFileName()
        {
            return "import" + m_messageCount.ToString() + ".mai";
        }

        /// <summary>
        /// No COM object or other resource is kept between calls, so there is nothing to release.
        /// </summary>
        public override void CloseObjects()
        {
        }

        /// <summary>
        /// Maps "contacts" to null so that DoBackupMessages leaves that top-level folder out of
        /// backups.
        /// </summary>
        static MailEnableSrvProvider()
        {
            s_predifinedImapFoldersMapping["contacts"] = null;
        }
    }
}
