using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using ICSharpCode.SharpZipLib.Zip;
using TormeRia;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace Plesk86.Tests
{
	[Collection("plesk86 panel")]
	public class AgentTests
	{
		// The agent as Plesk86MigratorPlatformimpl.GetAgent makes it once Plesk 8.6 is detected
		// (which it can't be here, see PlatformTests), initialized as the scout passes it on.
		static IAgent NewAgent()
		{
			Panel.Install();
			IAgent agent = new TormeRiaImpl();
			Assert.True(agent.Initialize(new MigrationParameters()));
			Assert.Equal(AgentStatus.Ready, agent.Status);
			return agent;
		}

		static string Users(XElement domain)
		{
			return string.Join(" ", domain.Elements().Where(e => e.Name != "name").Select(e => e.Name + ":" + e.Value).OrderBy(s => s));
		}

		// The system users' SQL: one row per kind and login (UNION drops alice.test's FTP user
		// listed twice), and only users linked to a domain.
		[Fact]
		public void QuickInfoListsTheClientsWithTheirDomainsAndSystemUsers()
		{
			XElement list = XDocument.Parse(NewAgent().GetQuickInfoXml()).Root;
			Assert.Equal("migration-objects-list", list.Name);
			Assert.Equal(new[] { "alice", "bob" }, list.Elements("client").Select(c => (string)c.Element("name")));
			XElement[] domains = list.Descendants("domain").ToArray();
			Assert.Equal(new[] { "alice.test", "shop.test", "bob.test" }, domains.Select(d => (string)d.Element("name")));
			Assert.Equal("ftpuser:alice_ftp sysuser:alice webuser:alice_web", Users(domains[0]));
			Assert.Equal("sysuser:shop", Users(domains[1]));
			Assert.Equal("fpseuser:bob_fp sysuser:bob", Users(domains[2]));
			Assert.NotNull(list.Element("server"));
		}

		// A client brings the IPs of its pool with their type; a domain the IP it is hosted on,
		// exclusive only where its owner's pool says so; each IP once.
		[Theory]
		[InlineData("<client><name>alice</name><domains><domain><name>alice.test</name></domain></domains></client>",
			"<ip><shared><source>10.0.0.1</source></shared></ip><ip><exclusive><source>10.0.0.2</source></exclusive></ip>")]
		[InlineData("<domain><name>shop.test</name></domain>",
			"<ip><exclusive><source>10.0.0.2</source></exclusive></ip>")]
		[InlineData("<domain><name>bob.test</name></domain>",
			"<ip><shared><source>10.0.0.1</source></shared></ip>")]
		public void IpAddressesOfTheSelectedAccounts(string selected, string ips)
		{
			string xml = NewAgent().GetIPAddressesXml("<migration-objects-list>" + selected + "</migration-objects-list>");
			Assert.Equal("<?xml version=\"1.0\" encoding=\"UTF-8\"?><ip-map>" + ips + "</ip-map>", xml);
		}

		static XElement PrepareDump(IAgent agent, string selected, out DumpDescription dump)
		{
			dump = agent.InitializeDump(new DumpDescription(agent.PlatformID, new MigrationParameters()));
			dump.m_RemoteNativeDumpDirectory = Path.Combine(Panel.Root, "dump-" + Guid.NewGuid().ToString("N"));
			string cwd = Directory.GetCurrentDirectory();
			dump = agent.PrepareDump(dump, "<migration-objects-list>" + selected + "</migration-objects-list>");
			Assert.Equal(cwd, Directory.GetCurrentDirectory());
			Assert.Equal(AgentStatus.DumpReady, agent.Status);
			using (ZipFile zip = new ZipFile(Path.Combine(dump.m_RemoteNativeDumpDirectory, dump.m_LocalNativeDumpFileName)))
			using (Stream entry = zip.GetInputStream(zip.GetEntry("dump.xml")))
				return XDocument.Load(entry).Root;
		}

		// A selected domain pulls its owner into the dump; the server's IPs always come with it.
		[Fact]
		public void PrepareDumpWritesTheArchiveOfTheSelectedAccounts()
		{
			DumpDescription dump;
			XElement root = PrepareDump(NewAgent(), "<domain><name>shop.test</name></domain>", out dump);
			Assert.Equal("{944A0D9D-3A02-41d3-8DE8-15F9839A4CD7}", dump.m_FormatID);
			Assert.Equal(new Version(8, 6, 0), dump.m_FormatVersion);
			Assert.Equal(new[] { "client 1 alice", "domain 2 shop.test" },
				root.Elements().Where(e => e.Name != "server").Select(e => e.Name + " " + (string)e.Attribute("id") + " " + (string)e.Attribute("name")));
			Assert.Equal(new[] { "10.0.0.1", "10.0.0.2" }, root.Element("server").Elements("ip").Select(ip => ip.Value));
		}

		// A name the database doesn't hold is logged and left out; the dump still runs.
		[Fact]
		public void AnUnknownClientIsSkippedWithAWarning()
		{
			TraceMemoryLogWriter trace = (TraceMemoryLogWriter)MigratorLogger.AddLogWriter(new TraceMemoryLogWriter("plesk86-" + Guid.NewGuid().ToString("N")));
			DumpDescription dump;
			XElement root = PrepareDump(NewAgent(), "<client><name>nobody</name></client>", out dump);
			Assert.Empty(root.Elements().Where(e => e.Name != "server"));
			LogData warning = Assert.Single(trace.ExtractAll(), d => d.Level == LogLevel.Warning);
			Assert.Equal("DumpWriter::GetDump client (nobody) isn't found in database", warning.Message);
		}
	}
}
