using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.IO;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using MailMsgMigrMng;

namespace ProviderTests
{
    /// <summary>
    /// A provider's backup and restore through 012's dump writer and reader, as 012 drives them;
    /// shared by the mail provider tests.
    /// </summary>
    internal static class ProviderDumps
    {
        /// <summary>Opens the account's dump in zip, lets the provider fill it, closes it.</summary>
        public static void Backup(string zip, CMailAccount account, Action<MailBackupWriter> backupMessages)
        {
            MailBackupWriter writer = new MailBackupWriter(new MailBackupFileContentWriter(zip));
            writer.BeginDump();
            writer.BeginDumpAccount(account);
            try
            {
                backupMessages(writer);
            }
            finally
            {
                writer.EndDumpAccount();
                writer.EndDump();
            }
        }

        /// <summary>The dump's messages as "folder|flags|subject", sorted.</summary>
        public static List<string> Dumped(string zip)
        {
            List<string> result = new List<string>();
            using (ZipFile archive = new ZipFile(zip))
            {
                XmlDocument description = new XmlDocument();
                description.Load(archive.GetInputStream(archive.GetEntry("MailMigrator.xml")));
                foreach (XmlElement stored in description.SelectNodes("/Accounts/Account/MessageFile"))
                {
                    string text = new StreamReader(archive.GetInputStream(archive.GetEntry(stored.GetAttribute("Body")))).ReadToEnd();
                    string subject = text.Split(new[] { "\r\n" }, StringSplitOptions.None)[1].Substring("Subject: ".Length);
                    result.Add(string.Format("{0}|{1}|{2}", MailMessage.MakeFolderName(stored.GetAttribute("Folder"), "/"), stored.GetAttribute("Flags"), subject));
                }
            }
            result.Sort(StringComparer.Ordinal);
            return result;
        }

        /// <summary>Hands each message of the dump to the provider; gives the restored flags by UID.</summary>
        public static StringDictionary Restore(string zip, Action<MailMessage, MailBackupReader> restoreMessage)
        {
            StringDictionary restored = new StringDictionary();
            MailBackupReader reader = new MailBackupReader(zip);
            reader.BeginRestore();
            try
            {
                reader.NextAccount();
                MailMessage message;
                while ((message = reader.NextMessage()) != null)
                {
                    restoreMessage(message, reader);
                    restored[message.UID.ToLowerInvariant()] = message.MailMessageFlagsToString();
                }
            }
            finally
            {
                reader.EndRestore();
            }
            return restored;
        }
    }
}
