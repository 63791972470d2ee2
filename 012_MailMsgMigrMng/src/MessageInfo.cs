/*
 * Defines serializable message shapes: a base holding a UID, an RFC 822 message adding a body
 * stream, and an IMAP4 message adding folder and flags. A binder limits which of those types a
 * serialized entry may name. The types have only getters, and no code here assigns their private
 * fields, so a default-constructed instance holds nulls and no flags.
 */
using System;
using System.IO;
using System.Runtime.Serialization;

namespace MailMsgMigrMng
{

	#region CMailMessage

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

	#region CMailMessageBinder

	/// <summary>
	/// Lets a dump's serialized message build only the message shapes above, their flags and the
	/// stream that holds the body; any other type in the entry is refused.
	/// </summary>
	internal sealed class CMailMessageBinder : SerializationBinder
	{
		static readonly Type[] messageTypes = { typeof(CRfc822MailMessage), typeof(CIMAP4MailMessage), typeof(CIMAP4MailMessageFlags), typeof(MemoryStream) };

		/// <summary>
		/// Matches on the full type name alone and ignores assemblyName, so a listed type binds
		/// whatever assembly the entry names.
		/// </summary>
		public override Type BindToType(string assemblyName, string typeName)
		{
			foreach (Type type in messageTypes)
			{
				if (type.FullName == typeName)
					return type;
			}
			throw new SerializationException("A mail message entry may not hold " + typeName);
		}
	}

	#endregion
}
