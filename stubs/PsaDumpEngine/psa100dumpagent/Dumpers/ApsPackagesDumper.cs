// Stand-in for the panel's dump engine (psa100dumpagent.Dumpers): the APS packages of the server's
// application vault, with their archives unless only the configuration is dumped.
using System;
using psadumpagent;
using psadumpschema;
using psadumpschema.Types;
using psa9dumpagent;
using psa9dumpagent.Dumpers;

namespace psa100dumpagent.Dumpers
{
    public class ApsPackagesDumper : Dumper
    {
        protected readonly Server m_server;
        protected readonly Admin m_admin;
        protected readonly VHostContentBuilder m_contentBuilder;

        public ApsPackagesDumper(Psa9DumpAgent dumpAgent, Server server, Admin admin)
            : base(dumpAgent)
        {
            m_server = server;
            m_admin = admin;
            m_contentBuilder = dumpAgent.ContentBuilder;
        }

        /// <summary>
        /// A package that fails is reported and left out.
        /// </summary>
        public virtual ApplicationVault dumpApplicationVault()
        {
            ApplicationVault vault = new ApplicationVault();
            using (PSASQLRecordSet rs = Db.query("SELECT * FROM apsPackages"))
            {
                while (rs.next())
                {
                    try
                    {
                        SAppPackage package = dumpApsPackage(rs);
                        if (!DumpEnv.ConfigurationOnly)
                        {
                            dumpApsPackageArchive(getPackageUid(rs), package);
                        }
                        vault.packages.Add(package);
                    }
                    catch (Exception e)
                    {
                        DumpEnv.onError(string.Format("Unable to dump APS package {0}", rs["name"]), e);
                    }
                }
            }
            return vault;
        }

        protected virtual SAppPackage dumpApsPackage(PSASQLRecordSet rs)
        {
            SAppPackage package = new SAppPackage();
            package.name = rs["name"];
            package.version = rs["version"];
            package.release = rs["release"];
            return package;
        }

        /// <summary>
        /// The package's folder among the panel's application packages.
        /// </summary>
        protected virtual void dumpApsPackageArchive(String cacheId, SAppPackage package)
        {
            m_contentBuilder.AddDirectoryToContent(package, CidType.PACKAGE_ARCHIVE, DumpEnv.GetSiteAppDistrDirectory(cacheId), m_admin, getApsPackageArchivePrefix(package));
        }

        protected virtual String getPackageUid(PSASQLRecordSet rs)
        {
            return rs["name"];
        }

        protected string getApsPackageArchivePrefix(SAppPackage package)
        {
            return FileNameStructureCreator.normalizeLongString(string.Format("apspkg_{0}-{1}-{2}", package.name, package.version, package.release), package.sappPackageId);
        }
    }
}
