/*
 * Extends the 10.1 domain dump so that each domain service carries the IP addresses bound to it,
 * read through IpDumper. The base dump methods run first, and their results are then patched.
 * Mail, mail lists, Tomcat and physical hosting gain service IPs. Standard and frame forwarding
 * are rebuilt as Forwarding objects holding the target URL plus the website IPs. Mail list and
 * Tomcat status moves into the properties block. Default certificates and the subdomain SSL and
 * FrontPage flags are read for this schema as well.
 */
using System;
using System.Collections.Generic;
using psadumpschema;
using psadumpagent;
using psa9dumpagent;
using psa101dumpagent;
using psa102dumpagent.Dumpers;

namespace psa102dumpagent
{
    public class PSADomainObject : psa101dumpagent.PSADomainObject
    {
        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Domain domain)
            : base(dumpAgent, owner, domain)
        {
        }

        public PSADomainObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace)
            : base(dumpAgent, owner, site, webspace)
        {
        }

        protected override void dumpMailSystem(Mailsystem mailSystem)
        {
            base.dumpMailSystem(mailSystem);
            // This runs after the base dump, so the mail service IP list replaces any list the
            // base set.
            mailSystem.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.MAIL);
        }

        protected override MailLists dumpMailLists()
        {
            MailLists ml = base.dumpMailLists();
            if (ml != null)
            {
                if (ml.properties == null)
                {
                    ml.properties = new psadumpschema.Types.DomainServiceProperties();
                }
                ml.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.MAILLIST);
                // Status is moved into the properties block and the top-level field is cleared, so
                // the output holds it only once.
                ml.properties.status = ml.status;
                ml.status = null;
            }
            return ml;
        }

        protected override Tomcat dumpTomCat()
        {
            Tomcat t = base.dumpTomCat();
            if (t != null)
            {
                if (t.properties == null)
                {
                    t.properties = new psadumpschema.Types.DomainServiceProperties();
                }
                t.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.TOMCAT);
                t.properties.status = t.status;
                t.status = null;
            }
            return t;
        }

        /// <summary>
        /// Standard and frame forwarding share one builder that uses the website service IPs; the
        /// base implementations are not called.
        /// </summary>
        protected override void dumpShosting()
        {
            Domain.shostingObject = dumpForwarding();
        }

        protected override void dumpFhosting()
        {
            Domain.fhostingObject = dumpForwarding();
        }

        protected psadumpschema.Types.Forwarding dumpForwarding()
        {
            psadumpschema.Types.Forwarding f = new psadumpschema.Types.Forwarding();
            f.url = getForwardingTarget(Domain);
            f.properties = new psadumpschema.Types.Forwarding.Properties();
            f.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.WEBSITE);
            return f;
        }

        protected override void dumpPhosting()
        {
            base.dumpPhosting();
            DomainPhosting dPhosting = Domain.phosting;
            if (dPhosting.properties == null)
            {
                dPhosting.properties = new PhostingProperties();
            }
            // Physical hosting gets the WEBSITE service IPs, the same set the forwarding objects
            // receive.
            dPhosting.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.WEBSITE);
        }

        /// <returns>default certificates identifiers of domain IP addresses</returns>
        protected override List<string> getDefaultCertsIds()
        {
            return new IpDumper(DumpAgent).GetDefaultCertsIds(Domain.id);
        }

        protected override void dumpDomainIpAddresses()
        {
            // The domain-level list is rebuilt from every IP of the domain, one dumpDomainIp entry
            // each, and replaces any earlier value.
            Domain.properties.ip = new List<psadumpschema.Ip>();
            foreach (String ip in PsaStructure.GetDomainIps(Domain.name))
            {
                Domain.properties.ip.Add(dumpDomainIp(ip));
            }
        }

        protected override void fillSubdomainGeneralSettings(Phosting phosting, Subdomain subdom, PSASQLRecordSet rs)
        {
            base.fillSubdomainGeneralSettings(phosting, subdom, rs);
            // These come from the same record set the base settings were read from, so that row
            // must carry the ssl, fp, fp_ssl and fp_enable columns.
            subdom.https = new psadumpschema.Types.CBoolean((rs["ssl"]), false);
            subdom.fp = new psadumpschema.Types.CBoolean((rs["fp"]), false);
            subdom.fpssl = new psadumpschema.Types.CBoolean((rs["fp_ssl"]), false);
            subdom.fpauth = new psadumpschema.Types.CBoolean((rs["fp_enable"]), false);
        }
    }
}
