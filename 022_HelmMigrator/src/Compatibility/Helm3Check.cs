using System;
using System.Collections.Generic;
using Helm3;

namespace HelmMigrator.Compatibility
{
    /// <summary>
    /// Reads the Helm 3 server through Helm 3's API and builds the report the checker shows: the
    /// server, its resellers, their users, the users' packages and the packages' domains. Issues
    /// come only from the migrator's own rules: the Helm 3 platform's lowest supported version
    /// (Helm3MigratorPlatform) and the domain name rule under which a mail account is not backed up
    /// (ixvarel.NameRules, as MailMigratorMng applies it).
    /// </summary>
    public static class Helm3Check
    {
        public const String ServerTarget = "Helm 3";
        // The administrator's users stand under this name at the resellers' level.
        public const String AdministratorTarget = "(administrator)";

        /// <summary>
        /// Any failure to read the server, including a version string that isn't a dotted version,
        /// ends the check with a FatalErrorException.
        /// </summary>
        public static Report Run()
        {
            try
            {
                Report server = new Report(ServerTarget);
                Version version = new Version(new CSecurity().Version);
                if (version < Helm3MigratorPlatform.MinHelmVersion)
                {
                    server.Issues.Add(new Issue("HelmVersion",
                        String.Format("Helm 3 version {0} is not supported", version),
                        String.Format("upgrade Helm to {0} or later", Helm3MigratorPlatform.MinHelmVersion), IssueSeverity.Error));
                }

                List<CUser> users = CUser.Search();
                foreach (CUser reseller in users)
                {
                    if (reseller.IsReseller)
                    {
                        server.SubReports.Add(GetSellerReport(reseller.LoginName, reseller.Id, users));
                    }
                }
                server.SubReports.Add(GetSellerReport(AdministratorTarget, 0, users));
                return server;
            }
            catch (Exception e)
            {
                throw new FatalErrorException("Cannot read Helm 3: " + e.Message, e);
            }
        }

        /// <summary>
        /// A reseller's users are its clients and the reseller itself, for the packages it holds.
        /// </summary>
        private static Report GetSellerReport(String target, int sellerId, List<CUser> users)
        {
            Report seller = new Report(target);
            foreach (CUser user in users)
            {
                if (user.Id == sellerId || (!user.IsReseller && user.ParentId == sellerId))
                {
                    Report userReport = new Report(user.LoginName);
                    foreach (CPackage package in CPackage.SearchByUser(user.Id))
                    {
                        userReport.SubReports.Add(GetPackageReport(package));
                    }
                    seller.SubReports.Add(userReport);
                }
            }
            return seller;
        }

        private static Report GetPackageReport(CPackage package)
        {
            Report packageReport = new Report(package.Name);
            foreach (CDomain domain in CDomain.SearchByPackage(package.Id))
            {
                Report domainReport = new Report(domain.Name);
                if (!ixvarel.NameRules.IsCorrectDomainName(domain.Name))
                {
                    domainReport.Issues.Add(new Issue("DomainName",
                        "Domain name is invalid, the mail accounts of the domain are not backed up",
                        "rename the domain before the migration", IssueSeverity.Warning));
                }
                packageReport.SubReports.Add(domainReport);
            }
            return packageReport;
        }
    }
}
