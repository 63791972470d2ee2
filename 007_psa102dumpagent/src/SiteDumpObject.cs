/*
 * Site-level counterpart of the 10.2 domain dump, for sites inside a webspace. Standard and frame
 * forwarding are rebuilt as Forwarding objects holding only the target URL, with no IP list. Mail
 * lists and Tomcat gain their service IPs and move their status into the properties block. Default
 * certificates come from IpDumper across all of the site's services, and the subdomain SSL and
 * FrontPage flags are read from the row set.
 */
using System.Collections.Generic;
using psadumpschema;
using psadumpagent;
using psa9dumpagent;
using psa100dumpagent;
using psa101dumpagent;
using psa102dumpagent.Dumpers;
using psa9dumpagent.Dumpers;

namespace psa102dumpagent
{
    public class SiteDumpObject : psa101dumpagent.SiteDumpObject
    {
        public SiteDumpObject(Psa9DumpAgent dumpAgent, object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
            : base(dumpAgent, owner, site, webspace, webspaceSiteApps)
        {
        }

        protected override void dumpShosting()
        {
            Domain.shostingObject = dumpForwarding();
        }

        protected override void dumpFhosting()
        {
            Domain.fhostingObject = dumpForwarding();
        }

        /// <summary>
        /// Unlike the domain version, this attaches no properties or IP addresses; only the
        /// forwarding URL is set.
        /// </summary>
        protected psadumpschema.Types.Forwarding dumpForwarding()
        {
            psadumpschema.Types.Forwarding f = new psadumpschema.Types.Forwarding();
            f.url = getForwardingTarget(Domain);
            return f;
        }

        /// <returns>default certificates identifiers of site IP addresses</returns>
        protected override List<string> getDefaultCertsIds()
        {
            return new IpDumper(DumpAgent).GetDefaultCertsIds(Domain.id);
        }

        protected override void fillSubdomainGeneralSettings(Phosting phosting, Subdomain subdom, PSASQLRecordSet rs)
        {
            base.fillSubdomainGeneralSettings(phosting, subdom, rs);
            subdom.https = new psadumpschema.Types.CBoolean((rs["ssl"]), false);
            subdom.fp = new psadumpschema.Types.CBoolean((rs["fp"]), false);
            subdom.fpssl = new psadumpschema.Types.CBoolean((rs["fp_ssl"]), false);
            subdom.fpauth = new psadumpschema.Types.CBoolean((rs["fp_enable"]), false);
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
                // Domain is passed as the service owner; DumpServiceIps yields null when it is not
                // a Domain instance.
                ml.properties.ip = new IpDumper(DumpAgent).DumpServiceIps(Domain, psadumpschema.Types.ServiceType.MAILLIST);
                // Status moves into the properties block and the top-level field is cleared, so it
                // is written only once.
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
    }
}
