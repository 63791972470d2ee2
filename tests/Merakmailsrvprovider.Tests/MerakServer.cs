using System;
using System.Collections.Generic;

namespace Merakmailsrvprovider.Tests
{
	// In place of the server's COM classes (API, domain and account objects), which Mono can't
	// create: they answer the provider's calls from the mail folder and the accounts a test sets.
	public class MerakApi
	{
		public static string MailPath;
		/// <summary>Accounts by address.</summary>
		public static readonly Dictionary<string, MerakAccount> Accounts = new Dictionary<string, MerakAccount>(StringComparer.OrdinalIgnoreCase);

		public object GetProperty(string name)
		{
			return name == "C_System_Storage_Dir_MailPath" ? MailPath : null;
		}
	}

	public class MerakDomain
	{
		string m_name;

		public bool Open(string name)
		{
			m_name = name;
			return true;
		}

		public object OpenAccount(string user)
		{
			MerakAccount account;
			return MerakApi.Accounts.TryGetValue(user.Contains("@") ? user : user + "@" + m_name, out account) ? account : null;
		}
	}

	public class MerakAccount
	{
		public string MailBoxPath;
		/// <summary>0 POP3, 1 IMAP and POP3, 2 IMAP.</summary>
		public int AccountType;

		public object GetProperty(string name)
		{
			return name == "U_MailBoxPath" ? (object)MailBoxPath : AccountType;
		}
	}
}
