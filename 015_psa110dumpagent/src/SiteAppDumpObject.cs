/*
 * Extends site-application parsing in three ways. As each installed application's XML is parsed,
 * its DNS record ids are appended to a list that domain and site dumps later treat as records to
 * ignore. It also copies the license use-stub flag when present, and embeds the APSC content file
 * as base64.
 */
namespace psa110dumpagent
{
	using System;
	using System.IO;
	using System.Text;
	using System.Collections.Generic;
	using System.Xml.XPath;

	using psa9dumpagent;
	using psadumpschema;

	public class SiteAppDumpObject : psa103dumpagent.SiteAppDumpObject
	{
		/// <summary>
		/// The list accumulates across every application parsed by this instance; it is never
		/// cleared, and duplicate ids are kept.
		/// </summary>
		private List<string> m_dnsRecordsIds = new List<string>();

		public SiteAppDumpObject(Psa9DumpAgent dumpAgent, Site domain)
			: base(dumpAgent, domain)
		{ }

		public IList<string> ApplicationDnsRecordsIds
		{
			get { return m_dnsRecordsIds; }
		}

		protected override psadumpschema.SappInstalled  parseApplicationInstanceInfo(XPathNavigator sappInstalledNavigator)
		{
			psadumpschema.SappInstalled result = base.parseApplicationInstanceInfo(sappInstalledNavigator);

			foreach (XPathNavigator dnsRecord in
					sappInstalledNavigator.Select("sapp-installed/dns-records/dns-record/id")) {
				m_dnsRecordsIds.Add(dnsRecord.Value);
			}

			return result;

		}

		protected override psadumpschema.SAppLicense dumpApplicationLicense(XPathNavigator sappInstalledNavigator, psadumpschema.SappInstalled application)
		{
			psadumpschema.SAppLicense license = base.dumpApplicationLicense(sappInstalledNavigator, application);
			if (license == null) {
				return null;
			}

			// When there is no use-stub node, the license keeps whatever useStub value the base
			// produced.
			XPathNavigator useStub = sappInstalledNavigator.SelectSingleNode("sapp-installed/sapp-license/use-stub");
			if (useStub != null) {
				license.useStub = new psadumpschema.Types.CBoolean(useStub.Value);
			}

			return license;
		}

		protected override void addApscDataToBackup(object 
			contentOwner, psadumpschema.SappInstalled siteApp, string apscContentFilename)
		{
			using (StreamReader reader = new StreamReader(apscContentFilename)) {
				// The file is read as text and then re-encoded as UTF-8, so the stored base64
				// holds UTF-8 bytes whatever the file's original encoding.
				siteApp.apscData = Convert.ToBase64String(Encoding.UTF8.GetBytes(reader.ReadToEnd()));
			}
		}
	}
}
