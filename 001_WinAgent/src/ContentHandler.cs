/*
 * Serves as the remote side of content transfer. Every method writes into one storage root, the
 * "remote" folder under MigratorConfig.DumpTempDir, and returns only a file name relative to it;
 * the caller pairs that name with the path from InitStorage. The writers do not create the root
 * themselves, so InitStorage has to run first, and Cleanup removes the root with everything in it.
 * Output names are fixed, so each call replaces the previous result of its kind.
 */
namespace WinAgent
{
	using System;
	using System.Collections.Generic;
	using System.Collections;
	using System.IO;
	using System.Text;
	using System.Xml;

	using ForeignMigratorCore;
	using ForeignMigratorCore.Logger;

	public sealed class ContentHandler : MarshalByRefObject, IContentHandler
	{
		private string StorageRootDirectory
		{
			get { return Path.Combine(MigratorConfig.DumpTempDir, "remote"); }
		}

		public string InitStorage()
		{
			if (!Directory.Exists(StorageRootDirectory))
				Directory.CreateDirectory(StorageRootDirectory);
			return StorageRootDirectory;
		}

		/// <summary>
		/// FileMode.Create replaces any earlier generated file. If the root does not exist, the
		/// FileStream constructor throws DirectoryNotFoundException.
		/// </summary>
		public string GenerateRandomContent(long sizeInBytes)
		{
			string fileName = "generated-random.zip";
			string path = Path.Combine(StorageRootDirectory, fileName);
			Logger.Debug(string.Format("Generating random content ({0} bytes) into temporary file {1}", sizeInBytes, fileName));
			using (FileStream stream = new FileStream(path, FileMode.Create, FileAccess.Write, FileShare.None))
			{
				// preallocate file only
				stream.SetLength(sizeInBytes);
			}
			return fileName;
		}

		public string GetDirectoryContent(string directoryName, List<string> includes, List<string> excludes, string user, string password)
		{
			Logger.Debug(string.Format("Packing content of {0} into temporary archive", directoryName));
			// Null include or exclude lists reach Pack as null arrays. Any failure is logged and
			// rethrown as a MigratorException whose message is the full exception text.
			try
			{
				psarepository.Repository repository = new psarepository.Repository(true);
				repository.ConnectToStd(StorageRootDirectory, "", "");
				ArrayList dirList = new ArrayList();
				ArrayList badDirList = new ArrayList();
				repository.Pack(directoryName, includes != null ? includes.ToArray() : null,
					excludes != null ? excludes.ToArray() : null,
					"", "content", ".zip", 5, -1L, dirList, badDirList, user, password);
				// This fixed name matches the "content" base name and ".zip" extension passed to
				// Pack.
				return "content.zip";
			}
			catch (Exception e)
			{
				Logger.Error(string.Format("Unable to pack content of directory {0}", directoryName), e);
				throw new MigratorException(e.ToString(), e);
			}
		}

		/// <summary>
		/// Builds an Accounts element holding one Domain, with Name and Storedname both set to the
		/// domain, and one Account per mail name with an empty Pwd. An empty list gives a Domain
		/// with no accounts. No XML declaration is written, and the bytes are decoded with the same
		/// ASCII encoding they were written in.
		/// </summary>
		private string getAccountsXml(string domain, List<string> mailNames)
		{
			string xml;
			using (MemoryStream ms = new System.IO.MemoryStream())
			{
				XmlWriter xmlWriter = new XmlTextWriter(ms, System.Text.Encoding.ASCII);
				xmlWriter.WriteStartElement("Accounts");
				xmlWriter.WriteStartElement("Domain");
				xmlWriter.WriteAttributeString("Name", domain);
				xmlWriter.WriteAttributeString("Storedname", domain);
				foreach (string name in mailNames)
				{
					xmlWriter.WriteStartElement("Account");
					xmlWriter.WriteAttributeString("Name", name);
					xmlWriter.WriteAttributeString("Pwd", "");
					xmlWriter.WriteEndElement();
				}
				xmlWriter.WriteEndElement();
				xmlWriter.WriteEndElement();
				xmlWriter.Flush();
				xmlWriter.Close();
				xml = Encoding.ASCII.GetString(ms.ToArray());
			}
			return xml;
		}

		public string GetMailContent(string domain, List<string> mailNames)
		{
			string accountsXml = getAccountsXml(domain, mailNames);
			Logger.Debug(string.Format("GetMailContent: get mail content for domain {0}. Generated XML {1}", domain, accountsXml));
			string daemonsworkdir = StorageRootDirectory;
			string domainMailZip = Path.Combine(StorageRootDirectory, "domainmail.zip");

			// Any archive from an earlier call is removed before the backup writes a new one at
			// the same path.
			if (File.Exists(domainMailZip))
			{
				Logger.Debug("GetMailContent: remove old domainmail.zip");
				File.Delete(domainMailZip);
			}

			try
			{
				psadumpagent.PSAMailBackupRestoreStarter.WorkDirectory = Path.Combine(MigratorConfig.WorkDirectory, "BackupUtils");
				psadumpagent.PSAMailBackupRestoreStarter.StartMailContentBackup("Mail content saving", accountsXml, daemonsworkdir, domainMailZip);
				// WaitForExit is called before returning, so the name is handed back only after
				// the started backup has been waited on.
				psadumpagent.PSAMailBackupRestoreStarter.WaitForExit();
				return "domainmail.zip";
			}
			catch (Exception e)
			{
				Logger.Error(string.Format("Unable to pack mail content of domain {0}", domain), e);
				throw new MigratorException(e.ToString(), e);
			}
		}

		public void Cleanup()
		{
			try
			{
				// Deletes the root recursively. Errors, such as the directory not existing, are
				// only logged at debug level, so a failed delete does not propagate.
				Directory.Delete(StorageRootDirectory, true);
			}
			catch (Exception e)
			{
				Logger.Debug(e.ToString());
			}
		}
	}
}
