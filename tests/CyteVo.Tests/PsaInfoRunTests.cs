/*
 * Runs the 10.4 and 11.0 psa info classes against the panel database that the shared PsaPanel
 * fixture serves, and checks the XML they produce: the quick-info object list, the capability info
 * gathered for the server and for each domain, the IP map of a selection, and full dumps written
 * to a folder. Each test builds a new info object through psaInfo104 or psaInfo110 with default
 * MigrationParameters, and the constructor and Dispose wrap every test in one Enter and one Leave
 * of the fixture. Selections are migration-objects-list strings, either written out as in
 * Res1Subtree or built by selection. Dumps go through the fixture's Dump, which returns the parsed
 * dump and its folder, and values reads the results back by XPath.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Xml;
using CyteVo;
using ForeignMigratorCore;
using Xunit;

namespace CyteVo.Tests
{
    /// <summary>
    /// 031's jobs on the psa database of tests/psa.sql, through PsaInfo104 and PsaInfo110 as their
    /// caller makes them (the example under examples/PleskInfoExample does the same).
    /// </summary>
    [Collection("psa info")]
    public class PsaInfoRunTests : IClassFixture<PsaPanel>, IDisposable
    {
        /// <summary>
        /// Selection of reseller res1 with its client alice and her domain example.com, plus the
        /// reseller's own domain example.org; it has the same shape getQuickInfo gives for res1,
        /// and both the IP-map test and the 10.4 dump test use it.
        /// </summary>
        private const string Res1Subtree = "<migration-objects-list><reseller><name>res1</name><clients><client><name>alice</name><domains>"
            + "<domain><name>example.com</name></domain></domains></client></clients><domains><domain><name>example.org</name></domain>"
            + "</domains></reseller></migration-objects-list>";

        /// <summary>
        /// xUnit makes a new instance of this class for every test but shares one fixture among
        /// them, so Enter and Leave run once per test.
        /// </summary>
        private readonly PsaPanel m_panel;

        public PsaInfoRunTests(PsaPanel panel)
        {
            m_panel = panel;
            m_panel.Enter();
        }

        public void Dispose()
        {
            m_panel.Leave();
        }

        /// <summary>
        /// Builds a new 10.4 info object on each call, typed as the PsaInfoBase its caller works
        /// with; the environment type argument comes from psa104dumpagent to match the version.
        /// </summary>
        private static PsaInfoBase psaInfo104()
        {
            return new PsaInfo104<psa104dumpagent.PsaDumpEnv>(new MigrationParameters());
        }

        /// <summary>
        /// The 11.0 counterpart, closed over the psa110dumpagent environment type.
        /// </summary>
        private static PsaInfoBase psaInfo110()
        {
            return new PsaInfo110<psa110dumpagent.PsaDumpEnv>(new MigrationParameters());
        }

        /// <summary>
        /// Turns kind:name strings into a migration-objects-list: "domain:example.com" becomes
        /// &lt;domain&gt;&lt;name&gt;example.com&lt;/name&gt;&lt;/domain&gt;, and a bare kind such
        /// as "server" becomes the empty element &lt;server /&gt;; with no arguments the list is
        /// empty.
        /// </summary>
        private static string selection(params string[] accounts)
        {
            return "<migration-objects-list>" + string.Concat(accounts.Select(a => {
                string[] kindName = a.Split(':');
                // Only the first two parts of the split are used, so an entry is read as kind,
                // then name.
                return kindName.Length == 1 ? "<" + a + " />" : "<" + kindName[0] + "><name>" + kindName[1] + "</name></" + kindName[0] + ">";
            })) + "</migration-objects-list>";
        }

        private static string[] values(XmlNode node, string xpath)
        {
            return node.SelectNodes(xpath).Cast<XmlNode>().Select(n => n.Value ?? n.InnerText).ToArray();
        }

        [Fact]
        public void QuickInfoListsTheResellersClientsAndDomainsOfThePanel()
        {
            // Resellers come first with their clients and their own domains, then clients directly
            // under the admin, then the admin's own domains, with admin-info and server at the
            // end; the whole string is compared, so both order and XML declaration matter.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><migration-objects-list>"
                + "<reseller><name>res1</name><clients><client><name>alice</name><domains><domain><name>example.com</name></domain></domains></client></clients>"
                + "<domains><domain><name>example.org</name></domain></domains></reseller>"
                + "<reseller><name>res2</name><clients><client><name>carol</name><domains><domain><name>example.biz</name></domain></domains></client></clients></reseller>"
                + "<client><name>bob</name><domains><domain><name>example.net</name></domain></domains></client>"
                + "<domain><name>example.info</name></domain><admin-info /><server /></migration-objects-list>",
                psaInfo104().getQuickInfo());
        }

        /// <summary>
        /// Exposes the capability data that getQuickInfo fills: the per-domain dictionary through
        /// the inherited field, and the server's entry by reflection.
        /// </summary>
        private class CapabilityProbe : PsaInfo104<psa104dumpagent.PsaDumpEnv>
        {
            public CapabilityProbe() : base(new MigrationParameters())
            {
            }

            public Dictionary<string, CapabilityInfo> Domains
            {
                get { return m_domainsResourceUsage; }
            }

            public CapabilityInfo Server
            {
                // GetField is called on PsaInfo<psa104dumpagent.PsaDumpEnv> itself, because a
                // lookup on a derived type does not return private fields declared on a base
                // class.
                get { return (CapabilityInfo)typeof(PsaInfo<psa104dumpagent.PsaDumpEnv>).GetField("m_serverResourceUsage", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(this); }
            }
        }

        /// <summary>What a CapabilityInfo holds, one line an entry (it has no readers: nothing in the code writes it out).</summary>
        private static List<string> describe(CapabilityInfo info)
        {
            // Reads a non-public instance field of info by name; each list below is cast to the
            // element type that field must have.
            Func<string, object> field = name => typeof(CapabilityInfo).GetField(name, BindingFlags.NonPublic | BindingFlags.Instance).GetValue(info);
            List<string> lines = new List<string>();
            // Lines are built in a fixed order (components, then resources, misc and database
            // servers, each in list order), which the expected arrays in the test follow.
            lines.AddRange(((List<CapabilityInfo.Component>)field("m_components")).Select(c => "component " + c.Name + "=" + c.Value + (c.AddOn ? " add-on" : "")));
            lines.AddRange(((List<KeyValuePair<string, string>>)field("m_resources")).Select(r => "resource " + r.Key + "=" + r.Value));
            lines.AddRange(((List<KeyValuePair<string, string>>)field("m_misc")).Select(m => "misc " + m.Key + "=" + m.Value));
            // For example, a local mysql on localhost, port 3306, version 5.5.30 prints as
            // "db-server mysql localhost:3306 local 5.5.30".
            lines.AddRange(((List<CapabilityInfo.DatabaseServer>)field("m_databaseServers")).Select(s => "db-server " + s.Type + " " + s.Host + ":" + s.Port + (s.Localhost ? " local " : " remote ") + s.Version));
            return lines;
        }

        [Fact]
        public void QuickInfoGathersTheCapabilityInfoOfTheServerAndEachDomain()
        {
            CapabilityProbe probe = new CapabilityProbe();
            // Called only to fill the probe's capability fields; the returned XML is not used.
            probe.getQuickInfo();

            Assert.Equal(new[] {
                "component mysql=5.5.30",
                "component php=true add-on", "component php_version=5.3 add-on", "component php_handler_type=fastcgi add-on",
                "component asp_dot_net=true", "component managed_runtime_version=4.0", "component webalizer=true",
                // The site shop.example.com in its webspace, counted as an add-on (10.4's query).
                "component asp=true add-on",
                "component spamfilter=true", "component antivirus=true", "component webmail=horde", "component mail=true", "component dns=true",
                // Each count on its own: 2 mailboxes, 1 alias, 1 web user, 1 mailing list.
                "resource resource.mailaccounts=2", "resource resource.aliases=1", "resource resource.webusers=1", "resource resource.maillists=1",
                "resource diskusage.db=500", "resource diskusage.vhost=1200", "resource diskusage.mail=3000",
                "misc sysuser=alice_com", "misc webuser=webuser1", "misc AXFR=true", "misc stat_ttl=3",
            }, describe(probe.Domains["example.com"]));
            // The site has its own entry in the dictionary, but that entry holds no components.
            Assert.DoesNotContain(describe(probe.Domains["shop.example.com"]), line => line.StartsWith("component"));
            Assert.Contains("component hard_quota=true", describe(probe.Domains["example.net"]));
            // The server-wide entry holds the account and domain counts, settings from the misc
            // table, and one db-server line per database server, local or remote.
            Assert.Equal(new[] {
                "component package.spamassassin=3.2.5",
                "resource resource.domains=6", "resource resource.accounts=6", "resource resource.aliases=1", "resource resource.webusers=1", "resource resource.mailaccounts=3",
                "misc hmail_password=hmail-secret", "misc include_admindumps=true", "misc secure_passwords=false", "misc subdomain_own_zones=true",
                "db-server mysql localhost:3306 local 5.5.30", "db-server mssql .\\MSSQLSERVER:1433 local 10.50.1600",
            }, describe(probe.Server));
        }

        [Fact]
        public void IpMapOfTheSelectedAccountsMarksSharedAndExclusiveIps()
        {
            // One info object serves all four calls, so each map has to come from its own
            // selection argument.
            PsaInfoBase info = psaInfo104();
            // res1 has 192.0.2.10 shared and 192.0.2.20 exclusive, as its client alice has the latter
            // and example.com (alice's) lies on it.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><ip-map><ip><shared><source>192.0.2.10</source></shared></ip>"
                + "<ip><exclusive><source>192.0.2.20</source></exclusive></ip></ip-map>", info.getIpAddressXml(Res1Subtree));
            // A domain's IPs are those of its website service, typed by its owner's pool.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><ip-map><ip><exclusive><source>192.0.2.20</source></exclusive></ip></ip-map>",
                info.getIpAddressXml(selection("domain:example.com")));
            // example.info belongs to the admin directly and lies on a shared IP.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><ip-map><ip><shared><source>192.0.2.30</source></shared></ip></ip-map>",
                info.getIpAddressXml(selection("domain:example.info")));
            // No selection: every account and domain.
            Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><ip-map><ip><shared><source>192.0.2.10</source></shared></ip>"
                + "<ip><shared><source>192.0.2.30</source></shared></ip><ip><exclusive><source>192.0.2.20</source></exclusive></ip></ip-map>",
                info.getIpAddressXml(""));
        }

        [Fact]
        public void Dump104HoldsTheSelectedAccountsWithThePhpSettingsOfTheirDomains()
        {
            string folder;
            // Runs a full dump into a new folder and returns the parsed dump; folder receives that
            // folder's path.
            XmlDocument dump = m_panel.Dump(psaInfo104(), Res1Subtree, out folder);

            // dump-result.xml records the outcome of the run: success here, and error in the test
            // with a missing client.
            Assert.Equal("<execution-result status=\"success\"/>", File.ReadAllText(Path.Combine(folder, "dump-result.xml")));
            Assert.Equal("10.4", dump.DocumentElement.GetAttribute("dump-version"));
            // The selection names no server, so the dump has no server element.
            Assert.Null(dump.SelectSingleNode("/migration-dump/server"));
            Assert.Equal(new[] { "res1" }, values(dump, "//reseller/@name"));
            Assert.Equal(new[] { "alice" }, values(dump, "//client/@name"));
            // Document order: the reseller's own domain example.org comes before its client's
            // example.com.
            Assert.Equal(new[] { "example.org", "example.com" }, values(dump, "//domain/@name"));
            XmlNode domain = dump.SelectSingleNode("/migration-dump/admin/reseller/client/domain[@name='example.com']");
            // The subscription's PHP settings, those of its hosting, those of its site.
            Assert.Equal(new[] { "PHP settings of the subscription", "60" }, values(domain, "php-settings/*"));
            // The first value is the element's description; then come the values of memory_limit
            // and register_globals, in the order the next line checks.
            Assert.Equal(new[] { "PHP settings of example.com", "128M", "off" }, values(domain, "phosting/php-settings/*"));
            Assert.Equal(new[] { "memory_limit", "register_globals" }, values(domain, "phosting/php-settings/setting/@name"));
            // The site keeps its own memory_limit of 64M rather than its subscription's 128M.
            Assert.Equal(new[] { "64M" }, values(domain, "site[@name='shop.example.com']/phosting/php-settings/setting[@name='memory_limit']"));
            // The IP is given with its type, exclusive, matching the IP map above.
            Assert.Equal(new[] { "192.0.2.20", "exclusive" }, values(domain, "properties/ip/*"));
            Assert.Equal(new[] { "info", "sales" }, values(domain, "mailsystem/mailuser/@name"));
            Assert.Equal(new[] { "blog" }, values(domain, "phosting/subdomain/@name"));
            // 10.4 keeps the DNS records of installed applications.
            Assert.Contains("wp.example.com.", values(domain, "dns-zone/dnsrec/@host"));
            Assert.Equal(new[] { "wordpress-1" }, values(domain, "sapp-installed/aps-registry-id"));
            // An application with two databases: each keeps its own info.
            Assert.Equal(new[] { "wordpress_1", "wordpress_2" }, domain.SelectNodes("sapp-installed/database").Cast<XmlElement>().Select(e => e.GetAttribute("name")));
            Assert.Equal(new[] { "wordpress-1-db", "wordpress-1-db2" }, values(domain, "sapp-installed/database/aps-registry-id"));
            // The client's users are listed under the client, not under the domain.
            Assert.Equal(new[] { "sales@example.com", "john" }, values(dump, "//client[@name='alice']/users/user/@name"));
            // The domain's content beside the dump, in its folder.
            Assert.Equal(new[] { "res1/alice/example.com/httpdocs.zip" }, values(domain, "phosting/content[@type='DOCROOT']/@path"));
            // The content path is relative to the dump folder and nests reseller, client and
            // domain, so the file exists at exactly that place.
            Assert.True(File.Exists(Path.Combine(folder, "res1", "alice", "example.com", "httpdocs.zip")));
        }

        [Fact]
        public void Dump110CarriesPasswordsWithTheirTypeAndLeavesOutTheDnsRecordsOfApplications()
        {
            string folder;
            // A client and one of its domains without the reseller, in the 11.0 format.
            XmlDocument dump = m_panel.Dump(psaInfo110(), selection("client:alice", "domain:example.com"), out folder);

            Assert.Equal("11.0", dump.DocumentElement.GetAttribute("dump-version"));
            // alice without her reseller: straight under the admin.
            XmlNode alice = dump.SelectSingleNode("/migration-dump/admin/client[@name='alice']");
            // Every password element holds the value and then its type.
            Assert.Equal(new[] { "alice-secret", "plain" }, values(alice, "password/*"));
            XmlNode domain = alice.SelectSingleNode("domain[@name='example.com']");
            // Two mail users: info is stored plain, while sales keeps the sym type it is stored
            // with.
            Assert.Equal(new[] { "info-secret", "plain", "sales-sym", "sym" }, values(domain, "mailsystem/mailuser/password/*"));
            Assert.Equal(new[] { "wp-secret", "plain" }, values(domain, "database/dbuser/password/*"));
            // A third child names the encoding, base64; the value is compared exactly as stored.
            Assert.Equal(new[] { "am3xgg3lTGRgWOO=", "sym", "base64" }, values(alice, "users/user[@name='john']/properties/password/*"));
            // The application's CNAME (record 3, named by the aps utility) is the application's.
            Assert.Equal(new[] { "A example.com.", "MX example.com.", "AXFR " }, domain.SelectNodes("dns-zone/dnsrec").Cast<XmlElement>()
                .Select(r => r.GetAttribute("type") + " " + r.GetAttribute("host")));
            // apsc-data carries the application's data base64 encoded; the expected text is the
            // UTF-8 encoding of the exact XML, trailing newline included.
            Assert.Equal(Convert.ToBase64String(System.Text.Encoding.UTF8.GetBytes("<apsc-data domain=\"example.com\"/>\n")),
                values(domain, "sapp-installed/apsc-data").Single());
            Assert.Equal(new[] { "false" }, values(domain, "sapp-installed/sapp-license/use-stub"));
        }

        [Fact]
        public void InSecurePasswordModeStoredPasswordsAreDumpedAsPlain()
        {
            // Each call runs a new dump that includes the server, so the db-server admins and the
            // misc table are in the result.
            Func<XmlDocument> dump = () => { string folder; return m_panel.Dump(psaInfo110(), selection("client:alice", "domain:example.com", "server"), out folder); };
            XmlDocument normal = dump();
            Assert.Equal(new[] { "am3xgg3lTGRgWOO=", "sym", "base64" }, values(normal, "//user[@name='john']/properties/password/*"));
            // With secure_passwords false, both database-server admin passwords keep the type
            // crypt.
            Assert.Equal(new[] { "crypt", "crypt" }, values(normal, "//db-server/db-admin/password/type"));

            // This changes the database that all tests share, which is why the finally block sets
            // the value back.
            m_panel.Execute("UPDATE misc SET val = 'TRUE' WHERE param = 'secure_passwords'");
            try
            {
                XmlDocument secure = dump();
                // In secure mode the sym password of john comes out as plain, and its encoding
                // child is gone.
                Assert.Equal(new[] { "am3xgg3lTGRgWOO=", "plain" }, values(secure, "//user[@name='john']/properties/password/*"));
                Assert.Equal(new[] { "plain", "plain" }, values(secure, "//db-server/db-admin/password/type"));
                // Passwords of the accounts table keep the type stored with them.
                Assert.Equal(new[] { "sales-sym", "sym" }, values(secure, "//mailuser[@name='sales']/password/*"));
                // The misc table goes with the server.
                Assert.Equal(new[] { "TRUE" }, values(secure, "/migration-dump/server/misc/param[@name='secure_passwords']"));
            }
            finally
            {
                // Sets back 'false', the value the normal dump above ran with, even when an
                // assertion fails.
                m_panel.Execute("UPDATE misc SET val = 'false' WHERE param = 'secure_passwords'");
            }
        }

        [Fact]
        public void TheServerKeepsTheCertificatesNoDomainUsesByDefault()
        {
            string folder;
            // Selecting only the server leaves no reseller, client or domain under the admin.
            XmlDocument dump = m_panel.Dump(psaInfo104(), selection("server"), out folder);

            Assert.Empty(dump.SelectNodes("/migration-dump/admin/*[self::reseller or self::client or self::domain]"));
            // Certificate 1 is on 192.0.2.20, the IP of example.com's website service.
            Assert.Equal(new[] { "2" }, values(dump, "/migration-dump/server/certificate-id"));
            // The admin's permissions are dumped even when no account is selected.
            Assert.Equal(new[] { "manage_dns", "create_clients" }, values(dump, "/migration-dump/admin/limits-and-permissions/permission/@name"));
        }

        [Fact]
        public void ASiteIsDumpedWithItsSubscriptionAndAnUnknownDomainIsLeftOut()
        {
            string folder;
            // A site, a name the panel lacks and a real domain: only example.net is dumped; the
            // site would go with its subscription, which is not selected, and the unknown name
            // gets a warning.
            XmlDocument dump = m_panel.Dump(psaInfo104(), selection("domain:shop.example.com", "domain:unknown.example", "domain:example.net"), out folder);

            Assert.Equal(new[] { "example.net" }, values(dump, "//domain/@name"));
            Assert.Empty(dump.SelectNodes("//site"));
            string log = File.ReadAllText(Path.Combine(folder, "psadump.log"));
            Assert.Contains("Warning: The following domains were not found on the host: unknown.example", log);
            Assert.Contains("Domain shop.example.com will be backed up with subscription example.com.", log);
            // Warnings in the log do not change the status, which stays success.
            Assert.Equal("<execution-result status=\"success\"/>", File.ReadAllText(Path.Combine(folder, "dump-result.xml")));
        }

        [Fact]
        public void SelectingAnAccountThePanelLacksEndsTheDumpInError()
        {
            // The test calls Dump itself rather than through the fixture, so it makes its own
            // unique folder under the fixture root.
            string folder = Path.Combine(m_panel.Root, "dumps", Guid.NewGuid().ToString("N"));
            DumpDescription dumpDesc = new DumpDescription(null, new MigrationParameters());
            // The dump writes dump.xml, dump-result.xml and psadump.log into this remote
            // directory.
            dumpDesc.m_RemoteNativeDumpDirectory = folder;

            // A selected client the panel lacks makes Dump throw MigratorException after the run
            // finishes.
            MigratorException e = Assert.Throws<MigratorException>(() => psaInfo110().Dump(dumpDesc, selection("reseller:res1", "client:nobody")));

            // The message wraps the inner ApplicationException, which gives the error count and
            // the first error's text.
            Assert.StartsWith("Unable to make dump: System.ApplicationException: The dump has 1 error(s); the first: The following clients were not found on the host: nobody", e.Message);
            Assert.EndsWith("See details in " + Path.Combine(folder, "psadump.log") + " at the source host.", e.Message);
            // Status error is written although the dump failed, and the part that was dumped stays
            // in dump.xml.
            Assert.Equal("<execution-result status=\"error\"/>", File.ReadAllText(Path.Combine(folder, "dump-result.xml")));
            // What could be dumped is there.
            Assert.Contains("<reseller name=\"res1\"", File.ReadAllText(Path.Combine(folder, "dump.xml")));
        }
    }
}
