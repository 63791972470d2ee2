using System;
using System.IO;
using System.Text;

namespace IMailmailsrvprovider.Tests
{
	/// <summary>
	/// Writes IMail mailboxes: folder\main.mbx and its main.uid, a count, then a 48-byte record a
	/// message (index, offset into the .mbx, UID, IMail flags at byte 20).
	/// </summary>
	public static class IMailMailbox
	{
		public static string Message(string subject)
		{
			return "From: sender@example.net\r\nSubject: " + subject + "\r\n\r\nBody of " + subject + "\r\n";
		}

		public static void Mailbox(string folder, params Tuple<uint, int, string>[] messages)
		{
			Directory.CreateDirectory(folder);
			MemoryStream mbx = new MemoryStream();
			using (BinaryWriter index = new BinaryWriter(File.Create(Path.Combine(folder, "main.uid"))))
			{
				index.Write(messages.Length);
				for (int i = 0; i < messages.Length; i++)
				{
					byte[] record = new byte[48];
					BitConverter.GetBytes(i).CopyTo(record, 0);
					BitConverter.GetBytes((int)mbx.Length).CopyTo(record, 4);
					BitConverter.GetBytes(messages[i].Item1).CopyTo(record, 8);
					BitConverter.GetBytes(messages[i].Item2).CopyTo(record, 20);
					index.Write(record);
					byte[] body = Encoding.GetEncoding(28591).GetBytes(Message(messages[i].Item3));
					mbx.Write(body, 0, body.Length);
				}
			}
			File.WriteAllBytes(Path.Combine(folder, "main.mbx"), mbx.ToArray());
		}
	}
}
