// Stand-in for Plesk 8's backup engine (psabackup), which can't be had here and would outgrow its
// one caller (018): it writes the archive that DumpParams.arcName() names, holding dump.xml with the
// selected clients and domains read from the psa database (and the server's IP addresses when
// m_dumpServerInfo is set), and reports through the progress callbacks. Content, mail, databases
// and skins are not dumped.
using System;
using System.Collections;
using System.Collections.Generic;
using System.IO;
using System.Xml;
using ICSharpCode.SharpZipLib.Zip;
using psaobsolete;

namespace psabackup
{
	public class BackupSettings
	{
		public bool DumpServerInfo { get; set; }
	}

	public static class CommonEnv
	{
		public static string GetTempPath()
		{
			return Path.GetTempPath();
		}
	}

	public class DumpParams
	{
		public bool m_dumpServerInfo;
		public bool m_nostop;
		public bool m_nostop_domain;
		public bool m_force;
		public bool m_overwriteFile;
		public bool m_dumpDomains;
		public bool m_dumpMail;
		public bool m_dumpDB;
		public bool m_dumpSkins;
		public bool m_dumpAllSb;
		public string m_dumpFile;
		/// <summary>Ids of the clients and domains to dump.</summary>
		public ArrayList m_clients = new ArrayList();
		public ArrayList m_domains = new ArrayList();

		public string arcName()
		{
			return m_dumpFile;
		}
	}

	public class DumpEnv : IDisposable
	{
		private readonly DumpParams m_params;
		private readonly ITaskProgress m_progress;
		private readonly string m_warningsLog;

		public DumpEnv(DumpParams dumpParams, ITaskProgress progress, string warningsLog)
		{
			m_params = dumpParams;
			m_progress = progress;
			m_warningsLog = warningsLog;
		}

		/// <summary>
		/// An id no longer in the database is a warning, also appended to the warnings log; an
		/// existing archive is replaced only with m_overwriteFile.
		/// </summary>
		public void start()
		{
			m_progress.disableCancel();
			try
			{
				m_progress.addCost((UInt64)(m_params.m_clients.Count + m_params.m_domains.Count));
				using (PSADatabase db = new PSAMySQLDatabase())
				using (FileStream file = new FileStream(m_params.arcName(), m_params.m_overwriteFile ? FileMode.Create : FileMode.CreateNew))
				using (ZipOutputStream zip = new ZipOutputStream(file))
				{
					zip.PutNextEntry(new ZipEntry("dump.xml"));
					using (XmlWriter xml = XmlWriter.Create(zip, new XmlWriterSettings { Indent = true }))
						writeDump(db, xml);
				}
			}
			catch (Exception ex)
			{
				m_progress.onError(ex);
				throw;
			}
			finally
			{
				m_progress.enableCancel();
			}
		}

		private void writeDump(PSADatabase db, XmlWriter xml)
		{
			xml.WriteStartElement("dump");
			if (m_params.m_dumpServerInfo)
			{
				xml.WriteStartElement("server");
				foreach (string[] row in db.query("SELECT ip_address FROM IP_Addresses ORDER BY ip_address"))
					xml.WriteElementString("ip", row[0]);
				xml.WriteEndElement();
			}
			foreach (object id in m_params.m_clients)
				dumpObject(db, xml, "client", "SELECT login FROM clients WHERE id = @p0", id);
			foreach (object id in m_params.m_domains)
				dumpObject(db, xml, "domain", "SELECT name FROM domains WHERE id = @p0", id);
			xml.WriteEndElement();
		}

		private void dumpObject(PSADatabase db, XmlWriter xml, string kind, string sql, object id)
		{
			List<string[]> rows = db.query(sql, id);
			if (rows.Count == 0)
			{
				string message = string.Format("{0} with id {1} not found", kind, id);
				File.AppendAllText(m_warningsLog, message + Environment.NewLine);
				m_progress.showWarning(message, null);
			}
			else
			{
				ITask task = m_progress.startTask(kind + " " + rows[0][0]);
				using (task as IDisposable)
				{
					task.addLog(kind + " " + rows[0][0]);
					xml.WriteStartElement(kind);
					xml.WriteAttributeString("id", Convert.ToString(id));
					xml.WriteAttributeString("name", rows[0][0]);
					xml.WriteEndElement();
				}
			}
			m_progress.delCost(1);
		}

		/// <summary>Nothing is held past start.</summary>
		public void Dispose()
		{
		}
	}
}
