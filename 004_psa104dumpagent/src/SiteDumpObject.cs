/*
 * Site dump object that adds three things to the inherited site dump. It records the site's parent
 * domain name, looked up by joining domains to itself, and copies webdeploy into scripting for
 * non-web-user records. It attaches PHP settings to hosting from domainParams, using the same rule
 * as the domain dumper.
 */
using System;
using psa9dumpagent;
using psa104dumpagent.Dumpers;
using psadumpschema;
using psadumpagent;
using Site = psadumpschema.Site;
using Domain = psadumpschema.Domain;

namespace psa104dumpagent
{
    public class SiteDumpObject : psa102dumpagent.SiteDumpObject
    {
        public SiteDumpObject(Psa9DumpAgent dumpAgent, Object owner, Site site, Domain webspace, psa100dumpagent.SiteAppDumpObject webspaceSiteApps)
            : base(dumpAgent, owner, site, webspace, webspaceSiteApps)
        {
        }

        protected override void dumpDomainExtra()
        {
            base.dumpDomainExtra();
            string parentDomainName = null;

            PSASQLRecordSet rs = null;
            // Any error in the query or while reading the row is passed to ignoreException,
            // leaving parentDomainName unset.
            try
            {
                // The self-join returns the parent's name, which is null when the site has no
                // parent domain.
                rs = this.Db.query(string.Format("SELECT d2.name AS parentDomainName, d2.displayName AS parentDomainDisplayName FROM domains d1 left join domains d2 on d1.parentDomainId = d2.id where d1.name = '{0}'", this.Db.escape(this.Domain.ascName)));
                using (rs)
                {
                    rs.next();
                    parentDomainName = rs["parentDomainName"];
                    // Only a non-empty parent name is stored, so a top-level site keeps whatever
                    // the base set.
                    if (!string.IsNullOrEmpty(parentDomainName))
                    {
                        this.Domain.parentDomainName = parentDomainName;
                    }
                }
            }
            catch (Exception e)
            {
                DumpEnv.ignoreException(e);

                // The record set is disposed in the catch as well, covering an exception thrown
                // after the query returned.
                if (rs != null)
                    rs.Dispose();
            }
        }

        protected override Scripting dumpScriptingFromRS(PSASQLRecordSet rs, bool webuser, bool sbdOnSubFolder)
        {
            Scripting scr = base.dumpScriptingFromRS(rs, webuser, sbdOnSubFolder);
            if (!webuser)
            {
                scr.webdeploy = rs.getItemByName("webdeploy");
            }
            return scr;
        }

        protected override T dumpPhosting<T>()
        {
            T retVal = base.dumpPhosting<T>();
            // PHP settings come from this site's domainParams; a null result from DumpSettings
            // overwrites the base value.
            if (domainParams.ContainsKey(PhpSettingsDumper.PHP_SETTING_ID))
            {
                PhpSettingsDumper phpSettingsDumper = new PhpSettingsDumper(DumpAgent);
                retVal.phpSettings = phpSettingsDumper.DumpSettings(domainParams[PhpSettingsDumper.PHP_SETTING_ID]);
            }
            return retVal;
        }
    }
}
