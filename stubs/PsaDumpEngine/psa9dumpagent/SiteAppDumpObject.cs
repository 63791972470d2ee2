// Stand-in for the panel's dump engine (psa9dumpagent): the applications installed on a domain. The
// panel's aps utility describes them (--backup-instances), one sapp-installed element each, in the
// dump's own XML; their databases and content are added.
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.Serialization;
using System.Xml.XPath;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent.Helpers;

namespace psa9dumpagent
{
    public class SiteAppDumpObject : PSADumpObject
    {
        private readonly Site m_domain;

        public SiteAppDumpObject(Psa9DumpAgent dumpAgent, Site domain)
            : base(dumpAgent, domain)
        {
            m_domain = domain;
        }

        public Site Domain
        {
            get { return m_domain; }
        }

        /// <summary>
        /// Nothing runs when the queries count no application. A failed application is reported
        /// and the next is dumped.
        /// </summary>
        public override void dump()
        {
            if (count(getSqlSelectForSiteApps()) == 0)
            {
                return;
            }
            bool withDatabases = count(getSqlSelectForSiteAppsWithDatabases()) > 0;
            string output = DumpEnv.execApiCli("aps", new Dictionary<string, string>()
            {
                { "--backup-instances", null },
                { "-domain", Domain.ascName },
            }).OutputString;
            string vhostDir = DumpEnv.ConfigurationOnly ? null : DumpEnv.GetDomainWwwRootDir(Domain.name);
            foreach (XPathNavigator sappInstalledNavigator in DumpHelpers.SplitElements(output, "sapp-installed"))
            {
                try
                {
                    SappInstalled application = parseApplicationInstanceInfo(sappInstalledNavigator);
                    if (withDatabases)
                    {
                        foreach (XPathNavigator dbId in sappInstalledNavigator.Select("sapp-installed/database/@id"))
                        {
                            application.databases.Add(dumpApplicationDatabase(Domain, Domain.id, dbId.Value, application));
                        }
                    }
                    dumpSiteAppContent(Domain, application, vhostDir);
                    ((Domain)Domain).applications.Add(application);
                }
                catch (Exception e)
                {
                    DumpEnv.onError(string.Format("Unable to dump an application of {0}", Domain.name), e);
                }
            }
        }

        private int count(IList<string> queries)
        {
            int total = 0;
            foreach (string query in queries)
            {
                using (PSASQLRecordSet rs = Db.query(query))
                {
                    if (rs.next())
                    {
                        total += Convert.ToInt32(rs[0]);
                    }
                }
            }
            return total;
        }

        protected virtual IList<string> getSqlSelectForSiteApps()
        {
            return new List<string>()
            {
                string.Format("SELECT COUNT(*) FROM apsResources WHERE pleskType = 'hosting' AND pleskId = {0}", Domain.id),
            };
        }

        protected virtual IList<string> getSqlSelectForSiteAppsWithDatabases()
        {
            return new List<string>()
            {
                string.Format("SELECT COUNT(*) FROM data_bases WHERE dom_id = {0}", Domain.id),
            };
        }

        /// <summary>
        /// The utility's database elements only name the databases by id: dump() adds them, dumped.
        /// </summary>
        protected virtual SappInstalled parseApplicationInstanceInfo(XPathNavigator sappInstalledNavigator)
        {
            using (System.Xml.XmlReader reader = sappInstalledNavigator.SelectSingleNode("sapp-installed").ReadSubtree())
            {
                SappInstalled application = (SappInstalled)new XmlSerializer(typeof(SappInstalled)).Deserialize(reader);
                application.databases.Clear();
                return application;
            }
        }

        protected virtual Database dumpApplicationDatabase(object owner, string ownerGuid, string dbId, SappInstalled siteApp)
        {
            return DumpAgent.DumpersFactory.DatabaseDumper.DumpDatabase(dbId);
        }

        /// <summary>
        /// The application's folder in the domain's document folder, unless only the configuration
        /// is dumped.
        /// </summary>
        protected virtual void dumpSiteAppContent(object owner, SappInstalled siteApp, string vhostDir)
        {
            if (DumpEnv.ConfigurationOnly || siteApp.sappInstalldir == null)
            {
                return;
            }
            addDirectoryToContent(siteApp, CidType.SAPP_CONTENT, Path.Combine(vhostDir, siteApp.sappInstalldir.prefix ?? string.Empty), owner,
                FileNameStructureCreator.normalizeShortString("sapp_" + siteApp.sappInstalldir.prefix, siteApp.apsRegistryId == null ? "" : siteApp.apsRegistryId.Value));
        }
    }
}
