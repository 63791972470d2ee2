using System;
using System.IO;

namespace MailMsgMigrMng
{

	#region CMailMessage

	/// <summary>
	/// Serializable message shapes whose fields are only set through serialization; this code never
	/// assigns them.
	/// </summary>
	[Serializable]
	internal abstract class CMailMessage
	{
		protected CMailMessage()
		{
		}
		
		public string UID
		{
			get
			{
				return m_uid;
			}
		}
		private string m_uid;
	}

	#endregion

	#region CRfc822MailMessage

	[Serializable]
	internal class CRfc822MailMessage : CMailMessage
	{
		public CRfc822MailMessage()
		{
		}

		public MemoryStream BodyStream
		{
			get
			{
				return m_bodyStream;
			}
		}
		private MemoryStream m_bodyStream;
	}

	#endregion

	#region CIMAP4MailMessage

	[Serializable]
	internal class CIMAP4MailMessage : CRfc822MailMessage
	{
		public CIMAP4MailMessage()
		{
		}

		public string FolderName
		{
			get
			{
				return m_folderName;
			}
		}
		private string m_folderName;

		public CIMAP4MailMessageFlags MailMessageFlags
		{
			get
			{
				return m_msgFlags;
			}
		}
		private CIMAP4MailMessageFlags m_msgFlags;	
	}

	#endregion
}
