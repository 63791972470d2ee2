// Stand-in for the panel's dump engine (psa9dumpagent): a domain's part of the dump, in the order
// doDomainDump gives: IP addresses, hosting or forwarding, mail, mailing lists, Java applications,
// databases, installed applications, DNS records, default certificates, users and roles, extras.
using System;
using System.Collections.Generic;
using System.IO;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent.Helpers;

namespace psa9dumpagent
{
    public class PSADomainObject : PSADumpObject
    {
        private readonly Site m_site;
        /// <summary>The domain whose webspace a site lies in; null for a domain.</summary>
        protected readonly Domain m_webspace;
        /// <summary>The domain's parameters (the dom_param table).</summary>
        protected Dictionary<string, string> domainParams;
        private string m_hostingType;
        private SiteAppDumpObject m_siteApps;

        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Domain domain)
            : base(dumpAgent, owner)
        {
            m_site = domain;
            domain.ParentInSchema = owner;
        }

        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace)
            : base(dumpAgent, owner)
        {
            m_site = site;
            m_webspace = webspace;
        }

        public Site Domain
        {
            get { return m_site; }
        }

        /// <summary>
        /// A domain goes to its owner in the dump, a site to its webspace's domain.
        /// </summary>
        public override void dump()
        {
            readDomainInfo();
            doDomainDump();
            if (m_webspace != null)
            {
                m_webspace.sites.Add(Domain);
            }
            else
            {
                ((IDomainsOwner)Owner).Domains.Add((Domain)Domain);
            }
        }

        /// <summary>
        /// Throws for a name no domain has.
        /// </summary>
        private void readDomainInfo()
        {
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT * FROM domains WHERE displayName = '{0}'", Db.escape(Domain.name))))
            {
                if (!rs.next())
                {
                    throw new ApplicationException(string.Format("Domain {0} is not found", Domain.name));
                }
                Domain.id = rs["id"];
                Domain.ascName = rs["name"];
                m_hostingType = rs["htype"];
                Domain.properties = new DomainProperties();
                Domain.properties.status = rs["status"];
            }
            DumpAgent.FsCreator.RegistryObjectPath(Domain, Domain.ascName, Domain.id, m_webspace ?? Owner);
        }

        protected virtual void doDomainDump()
        {
            domainParams = DumpHelpers.ReadNameValues(Db, string.Format("SELECT param, val FROM dom_param WHERE dom_id = {0}", Domain.id));
            dumpDomainIpAddresses();
            switch (m_hostingType)
            {
                case "vrt_hst":
                    dumpPhosting();
                    break;
                case "std_fwd":
                    dumpShosting();
                    break;
                case "frm_fwd":
                    dumpFhosting();
                    break;
            }
            string mailStatus = getServiceStatus("mail");
            if (mailStatus != null)
            {
                Mailsystem mailSystem = new Mailsystem();
                mailSystem.properties = new DomainServiceProperties();
                mailSystem.properties.status = mailStatus;
                dumpMailSystem(mailSystem);
                Domain.mailsystem = mailSystem;
            }
            Domain.maillists = dumpMailLists();
            Domain.tomcat = dumpTomCat();
            Domain.databases = DumpAgent.DumpersFactory.DatabaseDumper.DumpDatabases(Domain.id);
            if (m_webspace == null)
            {
                m_siteApps = createSiteAppDumpObject();
                m_siteApps.dump();
            }
            Domain.dnsRecords = dumpDnsRecords();
            Domain.defaultCertificates = getDefaultCertsIds();
            dumpSmbUsersAndRoles();
            dumpDomainExtra();
        }

        /// <summary>
        /// The owner's login the domain's IP types are looked up for.
        /// </summary>
        private string getOwnerLogin()
        {
            return PsaStructure.GetAccountNameFromId(PsaStructure.GetDomainOwnerId(m_webspace == null ? Domain.name : m_webspace.name));
        }

        protected virtual void dumpDomainIpAddresses()
        {
            Domain.properties.ip = new List<Ip>();
            foreach (string ip in PsaStructure.GetDomainIps(Domain.name))
            {
                Domain.properties.ip.Add(dumpDomainIp(ip));
            }
        }

        protected Ip dumpDomainIp(string ip)
        {
            Ip result = new Ip();
            result.ipAddress = new CIpAddress(ip);
            result.ipType = new IpTypeEntity(PsaStructure.GetAccountIpType(getOwnerLogin(), ip));
            return result;
        }

        protected virtual void dumpPhosting()
        {
            Domain.phosting = dumpPhosting<DomainPhosting>();
        }

        /// <summary>
        /// The hosting row with its system user, web users and subdomains, and unless only the
        /// configuration is dumped, the content of the document and CGI folders.
        /// </summary>
        protected virtual T dumpPhosting<T>() where T : Phosting, new()
        {
            T phosting = new T();
            DumpAgent.FsCreator.RegistryPhostingObjectPath(phosting, Domain.id, Domain);
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT hosting.*, sys_users.login sys_login FROM hosting LEFT JOIN sys_users ON hosting.sys_user_id = sys_users.id WHERE hosting.dom_id = {0}", Domain.id)))
            {
                if (!rs.next())
                {
                    throw new ApplicationException(string.Format("The hosting of {0} is not found", Domain.name));
                }
                phosting.sysUser = rs["sys_login"];
                phosting.scripting = dumpScriptingFromRS(rs, false, false);
            }
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT web_users.*, sys_users.login FROM web_users, sys_users WHERE web_users.sys_user_id = sys_users.id AND web_users.dom_id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    WebUser webUser = new WebUser();
                    webUser.name = rs["login"];
                    webUser.scripting = dumpScriptingFromRS(rs, true, false);
                    phosting.webusers.Add(webUser);
                }
            }
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT * FROM subdomains WHERE dom_id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    Subdomain subdomain = new Subdomain();
                    fillSubdomainGeneralSettings(phosting, subdomain, rs);
                    DumpAgent.FsCreator.RegistrySubdomainObjectPath(subdomain, subdomain.id, Domain);
                    phosting.subdomains.Add(subdomain);
                }
            }
            if (!DumpEnv.ConfigurationOnly)
            {
                string wwwRoot = DumpEnv.GetDomainWwwRootDir(Domain.name);
                if (!Directory.Exists(wwwRoot))
                {
                    DumpEnv.addWarning(string.Format("The content of {0} is not found in {1}. {2}", Domain.name, wwwRoot, DumpEnv.getReconfigureWebSiteMessage(Domain.name)));
                }
                addDirectoryToContent(phosting, CidType.DOCROOT, wwwRoot, Domain, "httpdocs");
                addDirectoryToContent(phosting, CidType.CGI_BIN, DumpEnv.GetDomainCgiBinDir(Domain.name), Domain, "cgi-bin");
                foreach (Subdomain subdomain in phosting.subdomains)
                {
                    dumpSubDomainContent(phosting, subdomain.name, subdomain);
                }
            }
            return phosting;
        }

        protected virtual Scripting dumpScriptingFromRS(PSASQLRecordSet rs, bool webuser, bool sbdOnSubFolder)
        {
            Scripting scripting = new Scripting();
            scripting.php = rs["php"];
            scripting.asp = rs["asp"];
            scripting.ssi = rs["ssi"];
            scripting.perl = rs["perl"];
            scripting.python = rs["python"];
            return scripting;
        }

        protected virtual void fillSubdomainGeneralSettings(Phosting phosting, Subdomain subdom, PSASQLRecordSet rs)
        {
            subdom.id = rs["id"];
            subdom.name = rs["name"];
            subdom.ascName = rs["name"];
        }

        protected virtual void dumpSubDomainContent(Phosting phosting, String name, Subdomain subdom)
        {
            addDirectoryToContent(subdom, CidType.SUBDOMAIN_DOCROOT, DumpEnv.getSubDomainWwwRootDir(Domain.name, name), subdom, "httpdocs");
        }

        protected virtual void dumpShosting()
        {
            Domain.shostingObject = new Forwarding();
            Domain.shostingObject.url = getForwardingTarget(Domain);
        }

        protected virtual void dumpFhosting()
        {
            Domain.fhostingObject = new Forwarding();
            Domain.fhostingObject.url = getForwardingTarget(Domain);
        }

        protected string getForwardingTarget(Site site)
        {
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT redirect FROM forwarding WHERE dom_id = {0}", site.id)))
            {
                return rs.next() ? rs[0] : null;
            }
        }

        /// <summary>
        /// The status of the domain's service of a type, null when the domain has none.
        /// </summary>
        private string getServiceStatus(string type)
        {
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT status FROM DomainServices WHERE dom_id = {0} AND type = '{1}'", Domain.id, type)))
            {
                return rs.next() ? rs[0] : null;
            }
        }

        /// <summary>
        /// The mailboxes with their passwords.
        /// </summary>
        protected virtual void dumpMailSystem(Mailsystem mailSystem)
        {
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT id, mail_name, account_id FROM mail WHERE dom_id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    MailUser mailUser = new MailUser();
                    mailUser.id = rs["id"];
                    mailUser.name = rs["mail_name"];
                    mailUser.password = DumpAgent.DumpersFactory.PasswordDumper.CreateAccountPassword(rs["account_id"]);
                    DumpAgent.FsCreator.RegistryMailNameObjectPath(mailUser, Domain);
                    mailSystem.mailusers.Add(mailUser);
                }
            }
        }

        /// <summary>
        /// Null when the domain has no mailing list service.
        /// </summary>
        protected virtual MailLists dumpMailLists()
        {
            string status = getServiceStatus("maillist");
            if (status == null)
            {
                return null;
            }
            MailLists mailLists = new MailLists();
            mailLists.status = status;
            using (PSASQLRecordSet rs = Db.query(string.Format("SELECT name FROM maillists WHERE dom_id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    mailLists.names.Add(rs[0]);
                }
            }
            return mailLists;
        }

        /// <summary>
        /// Null when the domain has no Java application service.
        /// </summary>
        protected virtual Tomcat dumpTomCat()
        {
            string status = getServiceStatus("tomcat");
            if (status == null)
            {
                return null;
            }
            Tomcat tomcat = new Tomcat();
            tomcat.status = status;
            return tomcat;
        }

        protected virtual SiteAppDumpObject createSiteAppDumpObject()
        {
            return new SiteAppDumpObject(DumpAgent, Domain);
        }

        /// <summary>
        /// The dumper of the installed applications of the domain's webspace.
        /// </summary>
        protected virtual SiteAppDumpObject getDomainSiteApp()
        {
            return m_siteApps;
        }

        /// <summary>
        /// The records of the domain's zone, but those getIgnoredDnsRecordsIds names.
        /// </summary>
        private List<DnsRecord> dumpDnsRecords()
        {
            IList<string> ignored = getIgnoredDnsRecordsIds();
            List<DnsRecord> records = new List<DnsRecord>();
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT r.id, r.type, r.host, r.val, r.opt FROM domains d, dns_recs r WHERE d.dns_zone_id = r.dns_zone_id AND d.id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    if (ignored.Contains(rs["id"]))
                    {
                        continue;
                    }
                    DnsRecord record = new DnsRecord();
                    record.type = rs["type"];
                    record.host = rs["host"];
                    record.val = rs["val"];
                    record.opt = rs["opt"];
                    records.Add(record);
                }
            }
            return records;
        }

        protected virtual IList<string> getIgnoredDnsRecordsIds()
        {
            return new List<string>();
        }

        /// <returns>default certificates identifiers of the IP addresses of the domain's hosting</returns>
        protected virtual List<string> getDefaultCertsIds()
        {
            List<string> certIds = new List<string>();
            using (PSASQLRecordSet rs = Db.query(string.Format(
                "SELECT c.id FROM hosting h, IP_Addresses ip, certificates c "
                + "WHERE h.ip_address_id = ip.id AND ip.ssl_certificate_id = c.id AND h.dom_id = {0}", Domain.id)))
            {
                while (rs.next())
                {
                    certIds.Add(rs["id"]);
                }
            }
            return certIds;
        }

        /// <summary>
        /// Version 9 has no users and roles of its own.
        /// </summary>
        protected virtual void dumpSmbUsersAndRoles()
        {
        }

        /// <summary>
        /// What a version adds to a domain after the rest.
        /// </summary>
        protected virtual void dumpDomainExtra()
        {
        }
    }
}
