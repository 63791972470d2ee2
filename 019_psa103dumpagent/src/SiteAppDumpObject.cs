/*
 * Extends site application dumping with APS registry ids, package ids, licenses, application
 * context, database registry data and APSC data archives. parseApplicationInstanceInfo runs per
 * installed application and records two things for later use. It stores the backup archive path
 * keyed by registry id, and per-database details keyed by database id. dumpApplicationDatabase and
 * dumpSiteAppContent look these entries up, so they rely on the parse having run for the same
 * application and database. The count queries tell the base class which APS resources belong to
 * this domain or its webspace.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Xml.XPath;

using psadumpagent;
using ixvarel;

using psa9dumpagent;

using psadumpschema;
using psadumpschema.Collections;
using psadumpschema.Types;

namespace psa103dumpagent
{
    public class SiteAppDumpObject : psa100dumpagent.SiteAppDumpObject
    {
        #region Fields

        /// <summary>
        /// Maps an application's APS registry id to the path of its backup archive file. It is
        /// filled during parsing and read in dumpSiteAppContent; a repeated registry id makes Add
        /// throw.
        /// </summary>
        protected Dictionary<String, String> m_aplicationApscDumps = new Dictionary<string, string>();

        /// <summary>
        /// Keyed by database id, so it keeps one entry per database.
        /// </summary>
        private Dictionary<String, SiteApplicationDatabaseInfo> m_databasesInfo = new Dictionary<string, SiteApplicationDatabaseInfo>();

        /// <summary>
        /// Numbers APSC archive content names so each archive this object adds gets its own prefix:
        /// sapp_apsc0, sapp_apsc1, and so on.
        /// </summary>
        private int m_apscArchiveCounter;

        #endregion
        public SiteAppDumpObject(Psa9DumpAgent dumpAgent, Site domain)
            :base(dumpAgent, domain)
        {
        }

        protected override IList<string> getSqlSelectForSiteApps()
        {
            List<String> queries = new List<string>();
            // Counts hosting or subscription resources whose pleskId is either this domain or the
            // webspace it belongs to.
            queries.Add(String.Format(
                "SELECT COUNT(*) FROM " +
                    "apsResources INNER JOIN domains ON " +
                        "(apsResources.pleskId = domains.id OR " +
                        " apsResources.pleskId = domains.webspace_id) " +
                "WHERE (apsResources.pleskType = 'hosting' OR " +
                        " apsResources.pleskType = 'subscription') " +
                    "AND (domains.id = {0} OR domains.webspace_id = {0})", Domain.id));
            // Counts subscription resources whose subscription row points at this domain as a
            // domain object.
            queries.Add(String.Format(
                "SELECT COUNT(*) FROM " +
                    "apsResources INNER JOIN Subscriptions ON " +
                        "(apsResources.pleskId = Subscriptions.id AND Subscriptions.object_type = 'domain') " +
                "WHERE apsResources.pleskType = 'subscription' " +
                    "AND Subscriptions.object_id = {0}", Domain.id));
            // Counts subdomain resources whose subdomain belongs to this domain or to its
            // webspace.
            queries.Add(String.Format(
                "SELECT COUNT(*) FROM " +
                    "apsResources INNER JOIN subdomains ON " +
                        "apsResources.pleskId = subdomains.id " +
                        "INNER JOIN domains ON " +
                            "(subdomains.dom_id = domains.id OR " +
                            "subdomains.dom_id = domains.webspace_id) " +
                "WHERE (apsResources.pleskType = 'subdomain') " +
                    "AND (domains.id = {0} OR domains.webspace_id = {0})", Domain.id));

            return queries;
        }


        protected override IList<String> getSqlSelectForSiteAppsWithDatabases()
        {
             List<String> queries = new List<string>();
 
             // Counts this domain's databases that are registered as APS resources of type db.
             queries.Add(String.Format(
                "SELECT COUNT(*) FROM " +
                    "data_bases INNER JOIN apsResources ON "+
                        "apsResources.pleskId = data_bases.`id` " +
                        "AND apsResources.pleskType = 'db' " +
                "WHERE data_bases.dom_id = {0}", Domain.id));
             return queries;       
        }

        protected override SappInstalled parseApplicationInstanceInfo(XPathNavigator sappInstalledNavigator)
        {
            SappInstalled application = base.parseApplicationInstanceInfo(sappInstalledNavigator);

            // The aps-registry-id and installdir aps-registry-id elements are read without null
            // checks, so both must be present. sapp-package-id is optional and keeps the base
            // value when absent.
            application.apsRegistryId = new ApsRegistryId(
                sappInstalledNavigator.SelectSingleNode("sapp-installed/aps-registry-id").ToString());
            XPathNavigator sappPackageId = 
                sappInstalledNavigator.SelectSingleNode("sapp-installed/sapp-spec/sapp-package-id");
            if (sappPackageId != null)
                application.sappSpec.sappPackageId = sappPackageId.ToString();

            // The archive path is only recorded here; it is attached and then deleted later in
            // dumpSiteAppContent.
            m_aplicationApscDumps.Add(application.apsRegistryId.Value, 
                sappInstalledNavigator.SelectSingleNode("sapp-installed/backup-archive-file").ToString());

            application.sappInstalldir.apsRegistryId = new ApsRegistryId(
                sappInstalledNavigator.SelectSingleNode("sapp-installed/sapp-installdir/aps-registry-id").ToString());
            
            // Attributes are read under the navigator's default namespace URI. A missing attribute
            // comes back as an empty string, which the IsNullOrEmpty checks in
            // dumpApplicationDatabase treat as not set.
            string ns = sappInstalledNavigator.GetNamespace(String.Empty);
            // Entries are keyed by the database id; a repeated database id makes Add throw.
            foreach (XPathNavigator dbNavigator in sappInstalledNavigator.Select("sapp-installed/database"))
            {
                    String id = dbNavigator.GetAttribute("id", ns);
                    DumpEnv.addDebug("Add info for db " + id); 
                    SiteApplicationDatabaseInfo info = new SiteApplicationDatabaseInfo()
                    {
                        apsRegistryId = dbNavigator.GetAttribute("aps-registry-id", ns),
                        user = dbNavigator.GetAttribute("user", ns),
                        dbExistent = dbNavigator.GetAttribute("db-existent", ns),
                        dbUserExistent = dbNavigator.GetAttribute("db-user-existent", ns),
                        prefix = dbNavigator.GetAttribute("prefix", ns)
                    };
                m_databasesInfo.Add(id, info);
            }

            // Context and license are filled after the registry data. A missing context element
            // makes addApplicationContext fail on a null navigator.
            addApplicationContext(sappInstalledNavigator, application);
            application.license = dumpApplicationLicense(sappInstalledNavigator, application);

            return application;
        }

        protected virtual SAppLicense dumpApplicationLicense(XPathNavigator sappInstalledNavigator, SappInstalled application)
        {
            // Returns null when there is no sapp-license element; when it exists, its registry id,
            // license type and activation code children are all required.
            XPathNavigator licenseNav = sappInstalledNavigator.SelectSingleNode("sapp-installed/sapp-license");
            if (licenseNav == null) return null;
            
            return new SAppLicense() { 
                apsRegistryId = new ApsRegistryId(licenseNav.SelectSingleNode("aps-registry-id").Value), 
                licenseType = licenseNav.SelectSingleNode("license-type").Value, 
                activationCode = licenseNav.SelectSingleNode("activation-code").Value 
            };
        }

        /// <summary>
        /// Overlays registry ids and existence flags parsed earlier; throws KeyNotFoundException if
        /// that database's info was never parsed.
        /// </summary>
        protected override Database dumpApplicationDatabase(object owner, string ownerGuid, string dbId, SappInstalled siteApp)
        {
            DumpEnv.addDebug("Fill db " + dbId); 
            Database db = base.dumpApplicationDatabase(owner, ownerGuid, dbId, siteApp);

            // The lookup uses the id attribute string. For example, dbId "12" needs an entry
            // parsed from a database element with id="12".
            SiteApplicationDatabaseInfo info = m_databasesInfo[dbId];

            // The registry id is always overwritten; the existence flag and prefix replace base
            // values only when non-empty.
            db.apsRegistryId = new ApsRegistryId(info.apsRegistryId);
            if (!String.IsNullOrEmpty(info.dbExistent))
                db.dbExistent = info.dbExistent;
            if (!String.IsNullOrEmpty(info.prefix))
                db.prefix = info.prefix;

            string user = info.user;
            // Only users whose name matches the recorded user ignoring case, e.g. "Wp_User" and
            // "wp_user", get the database's registry id and user-existent flag. Other users keep
            // their base values.
            foreach (DbUser dbUser in db.dbuser)
            {
                if (String.Compare(dbUser.name, user, StringComparison.OrdinalIgnoreCase) == 0)
                {
                    dbUser.apsRegistryId = new ApsRegistryId(info.apsRegistryId);
                    if (!String.IsNullOrEmpty(info.dbUserExistent))
                        dbUser.dbUserExistent = info.dbUserExistent;
                }
            }

            return db;            
        }

        protected override void dumpSiteAppContent(object owner, SappInstalled siteApp, string vhostDir)
        {
            base.dumpSiteAppContent(owner, siteApp, vhostDir);
            // For conflict-only dumps the base content is still dumped, but the APSC archive is
            // neither attached nor deleted.
            if (DumpEnv.Params.ForConflicts)
            {
                return;
            }

            // The indexer throws KeyNotFoundException if parsing never recorded an archive for
            // this registry id.
            string filename = m_aplicationApscDumps[siteApp.apsRegistryId.Value];
            // A missing file is skipped. An existing one is deleted even when attaching it throws,
            // and that exception still propagates.
            if (File.Exists(filename))
            {
                try
                {
                    addApscDataToBackup(owner, siteApp, filename);
                }
                finally
                {
                    File.Delete(filename);
                }
            }

        }

        protected virtual void addApscDataToBackup(object contentOwner, SappInstalled siteApp, String apscContentFilename)
        {
            // Post-increment: the first archive gets prefix sapp_apsc0 and the counter then
            // becomes 1.
            addFileToContent(siteApp, CidType.APSC_DATA, apscContentFilename, contentOwner, "sapp_apsc" + m_apscArchiveCounter++);
        }

        private static void addApplicationContext(XPathNavigator sappInstalledNavigator, SappInstalled application)
        {
            var ns = sappInstalledNavigator.GetNamespace(String.Empty);
            var contextNav = sappInstalledNavigator.SelectSingleNode("sapp-installed/context");
            // The context type comes from the type attribute; an absent attribute yields an empty
            // string rather than null.
            application.context = new SappContext(contextNav.GetAttribute("type", ns));
        }

        /// <summary>
        /// Per-database values copied as raw strings from a database element's attributes and held
        /// until dumpApplicationDatabase applies them.
        /// </summary>
        private class SiteApplicationDatabaseInfo
        {
            public String apsRegistryId;
            public String user;
            public String dbExistent;
            public String dbUserExistent;
            public String prefix;
        }
    }
}
