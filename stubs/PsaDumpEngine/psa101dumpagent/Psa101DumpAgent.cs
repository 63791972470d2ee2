// Stand-in for the panel's dump engine (psa101dumpagent): the agent of version 10.1 and its objects:
// a subscription's sites, the panel settings and the application vault of the server.
using System.Collections.Generic;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent;
using psa9dumpagent.Helpers;
using psa100dumpagent;

namespace psa101dumpagent
{
    public class Psa101DumpAgent : Psa100DumpAgent
    {
        public Psa101DumpAgent(DumpEnv dumpEnv, FileNameStructureCreator fsCreator)
            : base(dumpEnv, fsCreator)
        {
        }

        public override string getDumpVersion()
        {
            return "10.1";
        }

        protected override psa9dumpagent.Dumpers.DumpersFactory getDumpersFactory()
        {
            return new Dumpers.DumpersFactory(this);
        }

        protected override psa9dumpagent.ServerDumpObject getServerDumpObject(Admin admin, Server server)
        {
            return new ServerDumpObject(this, admin, server);
        }

        protected internal override psa9dumpagent.PSADomainObject getPSADomainObject(object owner, Domain domain)
        {
            return new PSADomainObject(this, owner, domain);
        }

        public override psa100dumpagent.SiteDumpObject CreateSiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
        {
            return new SiteDumpObject(dumpAgent, owner, site, webspace, webspaceSiteApps);
        }
    }

    /// <summary>
    /// A domain; a subscription's is followed by the sites in its webspace.
    /// </summary>
    public class PSADomainObject : psa9dumpagent.PSADomainObject
    {
        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Domain domain)
            : base(dumpAgent, owner, domain)
        {
        }

        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace)
            : base(dumpAgent, owner, site, webspace)
        {
        }

        protected override void doDomainDump()
        {
            base.doDomainDump();
            if (m_webspace != null)
            {
                return;
            }
            foreach (string site in PsaStructure.GetSubscriptionInternalVhosts(Domain.name, false))
            {
                if (site == Domain.name)
                {
                    continue;
                }
                PSADumpObject siteDumpObject = ((Psa100DumpAgent)DumpAgent).CreateSiteDumpObject(DumpAgent, Owner, new Site(site), (Domain)Domain,
                    (psa100dumpagent.SiteAppDumpObject)getDomainSiteApp());
                DumpAgent.dumpObject("site " + site, siteDumpObject);
            }
        }

        protected override psa9dumpagent.SiteAppDumpObject createSiteAppDumpObject()
        {
            return new psa100dumpagent.SiteAppDumpObject(DumpAgent, Domain);
        }
    }

    public class SiteDumpObject : psa100dumpagent.SiteDumpObject
    {
        public SiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
            : base(dumpAgent, owner, site, webspace, webspaceSiteApps)
        {
        }
    }

    /// <summary>
    /// The server, with the panel's settings (smb_settings) and the application vault.
    /// </summary>
    public class ServerDumpObject : psa9dumpagent.ServerDumpObject
    {
        protected Dictionary<string, string> m_smbSettings;

        public ServerDumpObject(Psa9DumpAgent dumpAgent, Admin owner, Server server)
            : base(dumpAgent, owner, server)
        {
        }

        protected override void doServerDump()
        {
            m_smbSettings = DumpHelpers.ReadNameValues(Db, "SELECT name, value FROM smb_settings");
            base.doServerDump();
            Server.applicationVault = ((Dumpers.DumpersFactory)DumpAgent.DumpersFactory).DumpApplicationVault(Server, Admin);
        }

        /// <summary>
        /// The panel settings of file sharing (those named fileSharing...).
        /// </summary>
        protected void dumpServerFileSharingSettings()
        {
            Server.fileSharingSettings = new List<NameValueElement>();
            foreach (KeyValuePair<string, string> setting in m_smbSettings)
            {
                if (setting.Key.StartsWith("fileSharing"))
                {
                    Server.fileSharingSettings.Add(new NameValueElement(setting.Key, setting.Value));
                }
            }
        }
    }

    public class PSAClientObject : psa9dumpagent.PSAClientObject
    {
        public PSAClientObject(Psa9DumpAgent dumpAgent, object owner, Client client, string[] domainNames)
            : base(dumpAgent, owner, client, domainNames)
        {
        }
    }

    public class PSAResellerObject : psa9dumpagent.PSAResellerObject
    {
        public PSAResellerObject(Psa9DumpAgent dumpAgent, object owner, Reseller reseller, string[] clientNames, string[] domainNames)
            : base(dumpAgent, owner, reseller, clientNames, domainNames)
        {
        }
    }
}
