/*
 * Extends the APS package dump with global package settings read from the aps command-line
 * utility. The utility's XML output is parsed once and cached in a navigator. dumpApplicationVault
 * clears that cache when the base vault dump ends, so each vault dump queries the utility again.
 * Each package is matched in that XML by its registryUid column, which also serves as the package
 * uid. The archive lookup matches the cacheId it is given against the same registryUid element.
 */
using System;
using System.IO;
using System.Collections.Generic;
using System.Xml.XPath;

using psa9dumpagent;
using psa9dumpagent.Helpers;
using psadumpagent;
using ixvarel;

using psadumpschema;
using psadumpschema.Types;

namespace psa103dumpagent.Dumpers
{
    public class ApsPackagesDumper : psa100dumpagent.Dumpers.ApsPackagesDumper
    {
        #region Fields

        /// <summary>
        /// Cached navigator over the utility output; null means it has not been loaded yet or was
        /// cleared after the last vault dump.
        /// </summary>
        private XPathNavigator m_packagesGlobalSettings;

        #endregion

        #region Properties

        private XPathNavigator packagesGlobalSettings
        {
            get
            {
                // Loaded on first access by running the aps utility with
                // --get-packages-global-settings. The output must be well-formed XML or
                // XPathDocument throws.
                if (m_packagesGlobalSettings == null)
                {
                    String result = this.DumpEnv.execApiCli("aps",
                        new Dictionary<String, String>() {
                            { "--get-packages-global-settings", null },
                        }).OutputString;

                    DumpEnv.addDebug("Utility result: " + result);

                    using (StringReader reader = new StringReader(result))
                    {
                        XPathDocument packagesPaths = new XPathDocument(reader);
                        m_packagesGlobalSettings = packagesPaths.CreateNavigator();
                    }
                }
                return m_packagesGlobalSettings;
            }
        }

        #endregion

        public ApsPackagesDumper(Psa9DumpAgent dumpAgent, Server server, Admin admin)
            : base(dumpAgent, server, admin)
        {
        }

        public override ApplicationVault dumpApplicationVault()
        {
            try
            {
                return base.dumpApplicationVault();
            }
            finally 
            { 
                // Cleared in finally, even when the base dump throws, so settings from one dump
                // are never reused by the next.
                m_packagesGlobalSettings = null; 
            }
        }

        protected override SAppPackage dumpApsPackage(PSASQLRecordSet rs)
        {
            SAppPackage package = base.dumpApsPackage(rs);

            // The registryUid value is placed directly inside the XPath literal. A package absent
            // from the output keeps whatever sapp-package-id the base dump set.
            XPathNavigator id = packagesGlobalSettings.SelectSingleNode(String.Format(
                "//package[registryUid='{0}']/sapp-package-id", rs["registryUid"]));
            if (id != null)
            {
                package.sappPackageId = id.ToString();
            }

            dumpPackageGloabalSettings(rs, package);

            return package;
        }

        private void dumpPackageGloabalSettings(PSASQLRecordSet rs, SAppPackage package)
        {
            XPathNodeIterator settings = packagesGlobalSettings.Select(String.Format(
                "//package[registryUid='{0}']/settings/setting", rs["registryUid"]));
            // settings stays unset when the package has no setting nodes. Otherwise each setting
            // keeps its name and all of its value nodes in document order, e.g. two value children
            // give a two-item list.
            if (settings.Count > 0)
            {
                package.settings = new SAppPackageSettings();
                package.settings.setting = new List<SAppPackageSetting>(settings.Count);

                foreach (XPathNavigator setting in settings)
                {
                    SAppPackageSetting currentsetting = new SAppPackageSetting();

                    // Each setting node is expected to have a name child; without one,
                    // SelectSingleNode returns null and reading Value throws.
                    currentsetting.name = setting.SelectSingleNode("name").Value;
                    currentsetting.value = new List<string>();

                    foreach (XPathNavigator value in setting.Select("value"))
                        currentsetting.value.Add(value.Value);

                    package.settings.setting.Add(currentsetting);
                }
            }
        }

        protected override void dumpApsPackageArchive(String cacheId, SAppPackage package)
        {
            XPathNavigator archivePath = packagesGlobalSettings.SelectSingleNode(String.Format(
                "//package[registryUid='{0}']/package-archive", cacheId));

            // A missing package-archive entry is reported as an InformationalException rather than
            // skipped. A found path is attached as PACKAGE_ARCHIVE content owned by the admin.
            if (archivePath != null)
            {
                m_contentBuilder.AddFileToContent(package, CidType.PACKAGE_ARCHIVE, archivePath.Value, m_admin, getApsPackageArchivePrefix(package));
            }
            else
                throw new InformationalException("Information about APS package archive location is not available");
        }

        /// <summary>
        /// Package uid is the registryUid column, the same key the XML lookups above match on.
        /// </summary>
        protected override String getPackageUid(PSASQLRecordSet rs)
        {
            return rs["registryUid"];
        }
    }
}
