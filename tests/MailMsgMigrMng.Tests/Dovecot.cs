/*
 * Reads, writes and empties test users' mailboxes on an IMAP server whose host, port and password
 * come from environment variables at type load. Every public helper opens its own connection
 * through login and disconnects before returning, so calls hold no shared connection. Clear and
 * Append prepare a mailbox, and Read flattens one into sorted lines so two mailboxes can be
 * compared as lists. MailConfig builds the Mail.config text that points the IMAP4 provider at the
 * same server.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using MailKit;
using MailKit.Net.Imap;
using MailKit.Security;
using MailMsgMigrMng;
using MimeKit;

namespace MailMsgMigrMng.Tests
{
	/// <summary>
	/// The test users' mailboxes on the Dovecot that .ci/services/dovecot.sh starts (IMAP_HOST,
	/// IMAP_PORT, IMAP_PASSWORD; loopback defaults), read and written over IMAP.
	/// </summary>
	public static class Dovecot
	{
		public static readonly string Host = Environment.GetEnvironmentVariable("IMAP_HOST") ?? "127.0.0.1";
		/// <summary>
		/// These run once, when the type is first used; a non-numeric IMAP_PORT makes int.Parse
		/// throw and the type unusable.
		/// </summary>
		public static readonly int Port = int.Parse(Environment.GetEnvironmentVariable("IMAP_PORT") ?? "10143");
		public static readonly string Password = Environment.GetEnvironmentVariable("IMAP_PASSWORD") ?? "secret";

		/// <summary>Mail.config's Providers element pointing the IMAP4 provider at this server.</summary>
		public static string MailConfig(string backupProvider, string restoreProvider, bool smartRestore, int port)
		{
			// Values are inserted as-is, without XML escaping. smartRestore becomes the lowercase
			// text "true" or "false".
			return string.Format("<MailMigrator><Providers backupProvider=\"{0}\" restoreProvider=\"{1}\" SmartRestore=\"{2}\">" +
				"<Provider idString=\"IMAP4\" Address=\"{3}\" Port=\"{4}\" Timeout=\"20\" /></Providers></MailMigrator>",
				backupProvider, restoreProvider, smartRestore ? "true" : "false", Host, port);
		}

		public static string MailConfig(string provider)
		{
			// The same provider serves backup and restore, with smart restore on and the
			// configured port.
			return MailConfig(provider, provider, true, Port);
		}

		static ImapClient login(string user)
		{
			ImapClient client = new ImapClient();
			// SecureSocketOptions.None keeps the connection unencrypted. Every user logs in with
			// the same password.
			client.Connect(Host, Port, SecureSocketOptions.None);
			client.Authenticate(user, Password);
			return client;
		}

		/// <summary>Empties the user's INBOX and deletes the user's other folders.</summary>
		public static void Clear(params string[] users)
		{
			foreach (string user in users)
			{
				using (ImapClient client = login(user))
				{
					// Longest names first deletes children before their parents; for example,
					// Work/Projects goes before Work.
					foreach (IMailFolder folder in client.GetFolders(client.PersonalNamespaces[0]).OrderByDescending(f => f.FullName.Length))
					{
						// INBOX is kept and emptied instead. NonExistent entries are only listed
						// as parents and cannot be deleted.
						if (!string.Equals(folder.FullName, "INBOX", StringComparison.OrdinalIgnoreCase) && (folder.Attributes & FolderAttributes.NonExistent) == 0)
							folder.Delete();
					}
					client.Inbox.Open(FolderAccess.ReadWrite);
					if (client.Inbox.Count > 0)
					{
						// Every index from 0 to Count-1 is marked Deleted, silently so no flag
						// updates come back, and Expunge then removes them.
						client.Inbox.AddFlags(Enumerable.Range(0, client.Inbox.Count).ToList(), MessageFlags.Deleted, true);
						client.Inbox.Expunge();
					}
					client.Disconnect(true);
				}
			}
		}

		/// <summary>Appends a message to the folder (its levels joined by '/'), created where missing.</summary>
		public static void Append(string user, string folder, string subject, MessageFlags flags, params string[] keywords)
		{
			using (ImapClient client = login(user))
			{
				IMailFolder target = client.Inbox;
				// Each level is looked up among the current parent's subfolders and created only
				// if missing, so appending twice to Work/Projects reuses both folders.
				if (folder != "INBOX")
				{
					IMailFolder parent = client.GetFolder(client.PersonalNamespaces[0]);
					foreach (string level in folder.Split('/'))
					{
						IMailFolder existing = parent.GetSubfolders().FirstOrDefault(f => f.Name == level && (f.Attributes & FolderAttributes.NonExistent) == 0);
						parent = existing ?? parent.Create(level, true);
					}
					target = parent;
				}
				MimeMessage message = new MimeMessage();
				message.From.Add(new MailboxAddress("Sender", "sender@example.net"));
				// The user name is parsed as the recipient address, so users are given as full
				// addresses.
				message.To.Add(MailboxAddress.Parse(user));
				message.Subject = subject;
				// A fixed date makes the message identical on every run.
				message.Date = new DateTimeOffset(2024, 1, 2, 3, 4, 5, TimeSpan.Zero);
				message.Body = new TextPart("plain") { Text = "Body of " + subject };
				target.Open(FolderAccess.ReadWrite);
				// Flags and keywords are set by the append itself, so the stored message carries
				// them without a further store command.
				target.Append(new AppendRequest(message, flags, keywords));
				client.Disconnect(true);
			}
		}

		/// <summary>
		/// The user's messages as "folder/with/slashes: subject [flags]", sorted; flags as IMAP text
		/// without \Recent.
		/// </summary>
		public static List<string> Read(string user)
		{
			List<string> result = new List<string>();
			using (ImapClient client = login(user))
			{
				List<IMailFolder> folders = client.GetFolders(client.PersonalNamespaces[0]).ToList();
				foreach (IMailFolder folder in folders)
				{
					// Folders that cannot be selected would fail to open and are skipped.
					if ((folder.Attributes & (FolderAttributes.NoSelect | FolderAttributes.NonExistent)) != 0)
						continue;
					folder.Open(FolderAccess.ReadOnly);
					// The range 0 to -1 fetches every message, with only the envelope and flags.
					foreach (IMessageSummary summary in folder.Fetch(0, -1, MessageSummaryItems.Envelope | MessageSummaryItems.Flags))
					{
						List<string> flags = new List<string>();
						// The order is fixed, not alphabetical: Answered and Draft print as
						// "\Answered \Draft".
						foreach (MessageFlags flag in new[] { MessageFlags.Seen, MessageFlags.Answered, MessageFlags.Flagged, MessageFlags.Draft, MessageFlags.Deleted })
						{
							if ((summary.Flags.Value & flag) != 0)
								flags.Add("\\" + flag);
						}
						// Keywords follow the system flags, sorted, so "\Flagged $Forwarded" is
						// stable.
						flags.AddRange(summary.Keywords.OrderBy(k => k));
						// The server's delimiter is replaced by '/', so a result such as
						// "Work/Projects" does not depend on the server's separator.
						result.Add(string.Format("{0}: {1} [{2}]", folder.FullName.Replace(folder.DirectorySeparator, '/'), summary.Envelope.Subject, string.Join(" ", flags)));
					}
					folder.Close();
				}
				client.Disconnect(true);
			}
			// Ordinal sorting makes the list independent of folder listing order and culture.
			result.Sort(StringComparer.Ordinal);
			return result;
		}

		/// <summary>A fresh temporary folder.</summary>
		public static string TempFolder(string prefix)
		{
			// The Guid suffix keeps folders from colliding. Nothing here removes them.
			string path = Path.Combine(Path.GetTempPath(), prefix + "-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(path);
			return path;
		}
	}
}
