/*
 * Runs the Helm3MigrationAgent console entry point through reflection and drives Helm3Agent
 * directly, both against a small XML data set written to a fresh temporary folder before each
 * test. The constructor writes the file and points HELM3_DATA at it, and Dispose deletes the
 * folder. Run swaps the console writer so each command's exit code and printed text can be
 * compared as a pair. Ips, Join and Summary reduce the XML the agents return to flat strings, so
 * one assertion can check the values and their order together.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using System.Runtime.ExceptionServices;
using System.Xml;
using ForeignMigratorCore;
using Xunit;

namespace HelmMigrator.Tests
{
    // The Helm 3 stand-in's data file is a process setting (HELM3_DATA), the console and the
    // current folder are shared: these tests run one after another.
    [Collection("Helm 3 data")]
    public class HelmMigratorTests : IDisposable
    {
        // Two servers, three domains; res1 sells to cli1 and cli2, cli3 is the administrator's.
        const string Data = @"<helm3 version='3.2.1'>
  <server id='1' netbios='WEB01' ip='192.0.2.10'>
    <ip>192.0.2.11</ip>
    <ip>192.0.2.12</ip>
    <service id='1' type='WWW' interface='IIS6' root='D:\Domains' />
    <service id='2' type='Mail' interface='MailEnable' />
  </server>
  <server id='2' netbios='WEB02' ip='198.51.100.20'>
    <ip>198.51.100.21</ip>
    <service id='3' type='WWW' interface='IIS6' root='E:\Sites' />
    <service id='4' type='Mail' interface='hMailServer' />
  </server>
  <user id='1' login='res1' reseller='true' />
  <user id='2' login='cli1' parent='1' />
  <user id='3' login='cli2' parent='1' />
  <user id='4' login='cli3' />
  <domain id='1' name='example.com' user='2' services='1 2'>
    <diskspace id='1' used='12.5' />
  </domain>
  <domain id='2' name='example.net' user='3' services='3 4' />
  <domain id='3' name='example.org' user='4' services='3 2' />
</helm3>";

        /// <summary>
        /// xUnit builds a new instance for every test, so each test gets its own folder under a
        /// unique Guid name and never sees files left by another test.
        /// </summary>
        readonly string m_dir = Path.Combine(Path.GetTempPath(), "helm3-" + Guid.NewGuid().ToString("N"));

        public HelmMigratorTests()
        {
            Directory.CreateDirectory(m_dir);
            File.WriteAllText(Path.Combine(m_dir, "helm3.xml"), Data);
            // The variable is process-wide and is overwritten here for every test, so the code
            // under test reads the copy belonging to the test that is running.
            Environment.SetEnvironmentVariable("HELM3_DATA", Path.Combine(m_dir, "helm3.xml"));
        }

        public void Dispose()
        {
            // The recursive flag removes the data file and anything else written into the folder
            // along with it.
            Directory.Delete(m_dir, true);
        }

        /// <summary>Runs the console agent's Main; returns its exit code and what it printed.</summary>
        static (int code, string output) Run(params string[] args)
        {
            // Main is looked up as a non-public static method. Its string[] is wrapped in an
            // object[] because Invoke takes the parameter list, and passing the array directly
            // would spread the strings as separate arguments.
            MethodInfo main = typeof(Helm3MigrationAgent).GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            // The previous writer is kept so the finally block can restore it; otherwise later
            // tests and the test runner would keep writing into this StringWriter.
            TextWriter console = Console.Out;
            StringWriter output = new StringWriter();
            Console.SetOut(output);
            try
            {
                int code = (int)main.Invoke(null, new object[] { args });
                // Trim drops the newline a WriteLine leaves behind, so a printed "0" compares
                // equal to "0", and a silent run gives "".
                return (code, output.ToString().Trim());
            }
            catch (TargetInvocationException e)
            {
                // Rethrowing the inner exception with its original stack lets Assert.Throws see
                // the agent's own exception type rather than TargetInvocationException. Throw
                // never returns; the throw after it only gives the catch block an ending the
                // language accepts.
                ExceptionDispatchInfo.Capture(e.InnerException).Throw();
                throw;
            }
            finally
            {
                Console.SetOut(console);
            }
        }

        /// <summary>
        /// Collects the ip attribute of each ip-address under the ip-addresses root in document
        /// order, so the tests check the order as well as the set.
        /// </summary>
        static string[] Ips(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            List<string> ips = new List<string>();
            foreach (XmlElement e in doc.SelectNodes("/ip-addresses/ip-address"))
                ips.Add(e.GetAttribute("ip"));
            return ips.ToArray();
        }

        [Fact]
        public void DiskspaceUsageIsTheDomainsUsedSpaceAndZeroForAnUnknownDomain()
        {
            // The expected text is formatted by decimal.ToString under the current culture, so a
            // culture with a comma separator expects "12,5". The unknown domain prints "0" and
            // still exits 0.
            Assert.Equal((0, 12.5m.ToString()), Run("--get-diskspace-usage", "example.com", "1"));
            Assert.Equal((0, "0"), Run("--get-diskspace-usage", "nosuch.com", "1"));
        }

        [Fact]
        public void VhostDirIsTheWebRootOfTheServerHoldingTheAddress()
        {
            // An extra address of the second server finds that server's web service.
            Assert.Equal((0, @"E:\Sites"), Run("--get-vhost-dir", "198.51.100.21"));
            // An address that belongs to no server prints nothing and still exits 0, unlike the
            // mail provider lookup below.
            Assert.Equal((0, ""), Run("--get-vhost-dir", "203.0.113.1"));
        }

        [Fact]
        public void MailProviderIsTheDomainsMailInterfaceAndAMissExits1()
        {
            // example.org lists services 3 and 2. The Mail one is service 2, on the first server,
            // so its interface is printed, not the second server's mail interface.
            Assert.Equal((0, "MailEnable"), Run("--get-mail-provider", "example.org"));
            // A missing domain exits 1 and prints nothing.
            Assert.Equal((1, ""), Run("--get-mail-provider", "nosuch.com"));
        }

        [Fact]
        public void IsFakeDomainAnswersWhetherTheDomainIsMissing()
        {
            // The answer is printed as the text of a bool, so the expected strings are "False" and
            // "True".
            Assert.Equal((0, "False"), Run("--is-fake-domain", "example.net"));
            Assert.Equal((0, "True"), Run("--is-fake-domain", "nosuch.com"));
        }

        [Fact]
        public void ServiceIpsAreThoseOfTheServerGivingTheNumberedService()
        {
            // Service type 2 is mail: example.org's mail lies on the first server, its web on the second.
            var (code, output) = Run("--get-service-ips", "example.org", "2");
            // Service 2 sits on server 1, whose main ip attribute comes first, followed by its two
            // ip children.
            Assert.Equal(0, code);
            Assert.Equal(new[] { "192.0.2.10", "192.0.2.11", "192.0.2.12" }, Ips(output));
            Assert.Equal((1, ""), Run("--get-service-ips", "nosuch.com", "2"));
        }

        [Fact]
        public void ServerIpsAreTheMainAddressThenTheOthers()
        {
            var (code, output) = Run("--get-server-ips", "WEB02");
            Assert.Equal(0, code);
            Assert.Equal(new[] { "198.51.100.20", "198.51.100.21" }, Ips(output));
            // The ArgumentException reaches the assertion because Run unwraps the reflection
            // wrapper.
            Assert.Throws<ArgumentException>(() => Run("--get-server-ips", "NOSUCH"));
        }

        [Fact]
        public void DumpWithAClientsListHoldsThoseClientsOnly()
        {
            string cwd = Environment.CurrentDirectory;
            // The current folder is process-wide, so it is restored in finally. On Unix a
            // backslash is not a path separator, so the c:\migrator path read below is relative
            // and resolves inside m_dir; on Windows it is an absolute path.
            Environment.CurrentDirectory = m_dir;
            try
            {
                // The dump run prints nothing and exits 0; its result is the file read next.
                Assert.Equal((0, ""), Run("--clients-list", "cli1,cli3"));
                XmlDocument dump = new XmlDocument();
                dump.LoadXml(File.ReadAllText(Path.Combine(@"c:\migrator", "helm3dump.xml")));
                // Each client prints as "name reseller". cli3 has no reseller, so it ends in a
                // bare space. res1 is not listed and appears only as the attribute value, never as
                // a reseller element.
                Assert.Equal("cli1 res1|cli3 ", Join(dump, "/helm3-dump/client", "@name", "@reseller"));
                Assert.Empty(dump.SelectNodes("//reseller"));
                // example.net belongs to the unlisted cli2, so only the listed clients' domains
                // are dumped.
                Assert.Equal("example.com cli1|example.org cli3", Join(dump, "/helm3-dump/domain", "@name", "@owner"));
                // example.org: web on the second server, mail on the first.
                Assert.Equal("WWW IIS6 E:\\Sites 198.51.100.20|Mail MailEnable  192.0.2.10",
                    Join(dump, "//domain[@name='example.org']/service", "@type", "@interface", "@root-web-directory", "@ip"));
            }
            finally
            {
                Environment.CurrentDirectory = cwd;
            }
        }

        /// <summary>
        /// Evaluates every field as an XPath relative to each matched node. A field that is missing
        /// contributes "". Fields are joined with spaces and nodes with "|"; for example, two
        /// clients give "cli1 res1|cli3 ".
        /// </summary>
        static string Join(XmlNode doc, string xpath, params string[] fields)
        {
            List<string> items = new List<string>();
            foreach (XmlNode node in doc.SelectNodes(xpath))
                items.Add(string.Join(" ", Array.ConvertAll(fields, f => node.SelectSingleNode(f)?.Value ?? "")));
            return string.Join("|", items);
        }

        /// <summary>The quick info as "reseller(client[domain] ...)" and root clients, in order.</summary>
        static string Summary(string quickInfo)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(quickInfo);
            List<string> items = new List<string>();
            // Each top-level child is a reseller or a client, and only resellers carry a clients
            // list.
            foreach (XmlElement account in doc.DocumentElement.ChildNodes)
            {
                string text = account.SelectSingleNode("name").InnerText;
                foreach (XmlNode domain in account.SelectNodes("domains/domain/name"))
                    text += "[" + domain.InnerText + "]";
                List<string> clients = new List<string>();
                foreach (XmlElement client in account.SelectNodes("clients/client"))
                    clients.Add(Summary("<r>" + client.OuterXml + "</r>"));
                // Resellers always get parentheses, even with no clients; clients get only their
                // name and bracketed domains.
                items.Add(account.Name == "reseller" ? text + "(" + string.Join(" ", clients) + ")" : text);
            }
            return string.Join(" ", items);
        }

        [Theory]
        [InlineData(null, null, "res1(cli1[example.com] cli2[example.net]) cli3[example.org]")]
        [InlineData("res1", null, "res1(cli1[example.com] cli2[example.net])")]
        [InlineData(null, "cli2", "cli2[example.net]")]
        // A listed client of a listed reseller stays under it, once.
        [InlineData("res1", "cli1, cli3", "res1(cli1[example.com] cli2[example.net]) cli3[example.org]")]
        public void QuickInfoListsTheResellersAndClientsChosen(string resellers, string clients, string expected)
        {
            Helm3Agent agent = new Helm3Agent();
            // Initialize runs with default parameters. A list is applied only when its row
            // supplies one, so a null list means no filtering, as the first row shows.
            agent.Initialize(new MigrationParameters());
            if (resellers != null)
                agent.InitializeResellersList(resellers);
            if (clients != null)
                agent.InitializeClientsList(clients);
            Assert.Equal(expected, Summary(agent.GetQuickInfoXml()));
        }

        [Fact]
        public void IpAddressesAreTheServiceAddressesOfTheSelectedDomains()
        {
            Helm3Agent agent = new Helm3Agent();
            agent.InitializeClientsList("cli3");
            // Only cli3's example.org is selected. Its services 3 and 2 give the main address of
            // server 2, then that of server 1, in the order of the services list. The servers'
            // extra addresses are left out.
            Assert.Equal(new[] { "198.51.100.20", "192.0.2.10" }, Ips(agent.GetIPAddressesXml(agent.GetQuickInfoXml())));
        }

        [Fact]
        public void DetectionEndsAtTheComLookupHereSoNoAgentIsHandedOut()
        {
            // Mono has no COM: the registration lookup before the version rule throws, and
            // GetAgent, which detects again, with it.
            var e = Assert.Throws<NotImplementedException>(() => new Helm3MigratorPlatform().GetAgent(Guid.NewGuid()));
            Assert.Contains("Unmanaged activation", e.Message);
        }
    }
}
