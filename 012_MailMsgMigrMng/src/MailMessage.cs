/*
 * Carries one mail message between a dump and a mail server: its UID, its folder, its IMAP flags
 * and its body, held either as a path or as bytes. Folder names are stored with the source
 * delimiter swapped for the StdFolderDelimiter marker, so SetFolderName and GetFolderName
 * translate between two stores' separators. Flags round-trip through the space-separated text that
 * MailMessageFlagsToString writes and GetMailMessageFlagsFromString reads.
 */
using System;
using System.Xml;
using Legacy;
using System.IO;
namespace MailMsgMigrMng
{
	public class MailMessage
	{
		/// <summary>
		/// If this marker text ever occurs in a real folder name, GetFolderName turns it into a
		/// separator too.
		/// </summary>
		public const string StdFolderDelimiter = "<?FolderDelimiter?>";
		public const string Node_Message = "Message";
		public const string Node_MessageFile = "MessageFile";

		public const string Attribute_UID = "UID";
		public const string Attribute_Flags = "Flags";
		public const string Attribute_Body = "Body";
		public const string Attribute_Folder = "Folder";

		public MailMessage(string messageUID)
		{
			UID = messageUID;
		}

		/// <summary>
		/// Never returns null, because an unset folder reads as an empty string.
		/// </summary>
		public string FolderName
		{
			get
			{
				return (m_folderName != null) ? m_folderName : string.Empty;
			}
		}

		public CIMAP4MailMessageFlags MailMessageFlags
		{
			get
			{
				return m_msgFlags;
			}
			set
			{
				m_msgFlags = value;
			}
		}

		public bool HasUID
		{
			get
			{
				return !string.IsNullOrEmpty(UID);
			}
		}

		/// <summary>
		/// SetFolderName("Inbox/Work", "/") stores "Inbox&lt;?FolderDelimiter?&gt;Work". A null or
		/// empty name or delimiter is stored as given.
		/// </summary>
		public void SetFolderName(string FolderName, string Delimiter)
		{
			if (!string.IsNullOrEmpty(FolderName) && !string.IsNullOrEmpty(Delimiter))
			{
				FolderName = FolderName.Replace(Delimiter, StdFolderDelimiter);
			}
			m_folderName = FolderName;
		}

		public void SetFolderName(string FolderName)
		{
			SetFolderName(FolderName, "\\");
		}

		public string GetFolderName(string Delimiter)
		{
			return MakeFolderName(FolderName, Delimiter);
		}
		
		/// <summary>
		/// Reverses SetFolderName: with "." the stored "Inbox&lt;?FolderDelimiter?&gt;Work" becomes
		/// "Inbox.Work". An empty Delimiter leaves the marker in. A null FolderName with a
		/// non-empty Delimiter throws, which GetFolderName avoids because FolderName is never null.
		/// </summary>
		public static string MakeFolderName(string FolderName, string Delimiter)
		{
			return string.IsNullOrEmpty(Delimiter) ? FolderName : FolderName.Replace(StdFolderDelimiter, Delimiter);
		}
				
		/// <summary>
		/// Writes one token per set flag in a fixed order and trims the leading space. Seen plus
		/// Flagged gives "\Seen \Flagged", and no flags give an empty string.
		/// </summary>
		public string MailMessageFlagsToString()
		{
			string res = string.Empty;

			if ((m_msgFlags & CIMAP4MailMessageFlags.Seen) > 0)
				res += " \\Seen";

			if ((m_msgFlags & CIMAP4MailMessageFlags.Answered) > 0)
				res += " \\Answered";
			
			if ((m_msgFlags & CIMAP4MailMessageFlags.Flagged) > 0)
				res += " \\Flagged";

			if ((m_msgFlags & CIMAP4MailMessageFlags.Draft) > 0)
				res += " \\Draft";

			if ((m_msgFlags & CIMAP4MailMessageFlags.Deleted) > 0)
				res += " \\Deleted";

			if ((m_msgFlags & CIMAP4MailMessageFlags.Forwarded) > 0)
				res += " $Forwarded";

			if ((m_msgFlags & CIMAP4MailMessageFlags.MDNSent) > 0)
				res += " $MDNSent";
			
			return res.Trim();
		}

		public void MailMessageFlagsFromString(string Flags)
		{
			m_msgFlags = GetMailMessageFlagsFromString(Flags);
		}
		
		/// <summary>
		/// Each flag is found by a case-insensitive substring search, so order and separators do
		/// not matter: "\FLAGGED \seen" yields Seen | Flagged. A null string throws, and an empty
		/// one yields None.
		/// </summary>
		public static CIMAP4MailMessageFlags GetMailMessageFlagsFromString(string flags)
		{
			if (flags == null)
				throw new ArgumentNullException("flags");

			CIMAP4MailMessageFlags res = CIMAP4MailMessageFlags.None;

			if (flags.IndexOf("\\Seen", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Seen;

			if (flags.IndexOf("\\Answered", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Answered;
			
			if (flags.IndexOf("\\Flagged", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Flagged;

			if (flags.IndexOf("\\Draft", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Draft;
			
			if (flags.IndexOf("\\Deleted", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Deleted;
			
			if (flags.IndexOf("$Forwarded", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.Forwarded;
			
			if (flags.IndexOf("$MDNSent", StringComparison.OrdinalIgnoreCase) >=0)
				res |= CIMAP4MailMessageFlags.MDNSent;
			
			return res;
		}

		public static bool IsMailMessageNode(XmlReader XmlReader)
		{
			if (XmlReader == null)
				throw new ArgumentNullException("XmlReader");
			return XmlReader.NodeType == XmlNodeType.Element && (XmlReader.Name == Node_Message || XmlReader.Name == Node_MessageFile);
		}

		/// <summary>
		/// Every character in Path.GetInvalidPathChars becomes defaultChar. A message without a UID
		/// yields an empty string.
		/// </summary>
		public string GetValidFileNameUID(char defaultChar)
		{
			if (!HasUID)
				return string.Empty;

			string res = UID;

			char[] invalidPathChars = Path.GetInvalidPathChars();

			for (int i = 0; i < invalidPathChars.Length; i++)
			{
				if (res.IndexOf(invalidPathChars[i]) >= 0)
					res = res.Replace(invalidPathChars[i], defaultChar);
			}
			return res;
		}
		
		public string GetValidFileNameUID()
		{
			return GetValidFileNameUID('a');
		}
		
		/// <summary>
		/// A UID made only of digits is parsed directly, so "1234" gives 1234, and one above
		/// uint.MaxValue makes Convert.ToUInt32 throw. Any other character switches to the absolute
		/// value of the string's hash code. A missing UID gives 0.
		/// </summary>
		public uint GetUIntFromUID()
		{
			if (!HasUID)
			{
				return 0;
			}

			for (int i = 0; i < UID.Length; i++)
			{
				if (!char.IsDigit(UID[i]))
				{
					int idHash = UID.GetHashCode();
					return (idHash < 0) ? Convert.ToUInt32(-idHash) : Convert.ToUInt32(idHash);
				}
			}
			return Convert.ToUInt32(UID);
		}
		
		/// <summary>
		/// mailAccount must not be null, since its DisplayName is read.
		/// </summary>
		public void LogDuplicateMessage(CMailAccount mailAccount)
		{
			MailLogger.Debug(string.Format("Message with ID='{0}' for account {1} already exists and equal.", UID, mailAccount.DisplayName));
		}

		public string UID
		{
			get;
			set;
		}
		
		public string BodyPath
		{
			get;
			set;
		}
		
		public byte[] BodyContent
		{
			get;
			set;
		}

		private string m_folderName;
		private CIMAP4MailMessageFlags m_msgFlags;	
	}
}
