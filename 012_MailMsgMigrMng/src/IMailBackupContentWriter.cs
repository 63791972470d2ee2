/*
 * Contract for a mail backup writer: callers add a content description, accounts and messages,
 * each message given either as a file path or as text, then call Save.
 */
namespace MailMsgMigrMng
{
	public interface IMailBackupContentWriter
	{
		void AddMailContentDescription(string fileName);
		void AddMailAccount(string accountName);
		void AddMailMessageFile(string pathInDump, string messageFilePath);
		void AddMailMessageString(string pathInDump, string messageFileContent);

		void Save();
	}

}
