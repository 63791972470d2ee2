/*
 * Exercises WinAgentImpl, the scout, with the test platforms that sit in this assembly's folder.
 * The tests cover session keys, the host-info XML, platform lookup by id, calls passed on to a
 * platform's agent, dump folder names and log extraction. Before each test, ScoutTestBase gives it
 * a fresh temp folder for dumps and points the platforms directory at the test assembly. It also
 * resets the deprecated flag, the application domain's agent slot and any open session, and ends
 * the session again afterwards. Some tests repoint MigratorConfig.PlatformsDirectory after the
 * scout is built, so the scout has to read that folder when a call needs it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Xml;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using Xunit;

namespace WinAgent.Tests
{
    /// <summary>
    /// The scout's state is static (session key, MigratorConfig, the agent handed over through the
    /// application domain, the logger): every test class here is in the one "scout" collection.
    /// </summary>
    public abstract class ScoutTestBase : IDisposable
    {
        /// <summary>
        /// Unique per test instance, so two tests never share dump folders; Dispose deletes it with
        /// everything below it.
        /// </summary>
        protected readonly string m_temp;
        protected readonly WinAgentImpl m_scout;

        protected ScoutTestBase()
        {
            // The "N" format gives the Guid as 32 hex digits without dashes, which is safe in a
            // folder name.
            m_temp = Path.Combine(Path.GetTempPath(), "winagent-tests-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(m_temp);
            // Dumps go below the temp folder so Dispose removes them too; nothing here creates the
            // dumps folder, because the dump tests create it when they prepare a dump.
            MigratorConfig.DumpTempDir = Path.Combine(m_temp, "dumps");
            // The test platforms are compiled into this assembly, so its own folder serves as the
            // platforms folder; tests that want no platforms or a bad file repoint it.
            MigratorConfig.PlatformsDirectory = Path.GetDirectoryName(typeof(TestPleskPlatform).Assembly.Location);
            // The flag is static and ADeprecatedPanelIsNoDetectedPanel sets it, so it is cleared
            // before every test.
            TestDeprecatedPlatform.Detected = false;
            // Clears any agent an earlier test left in the application domain;
            // WithoutAnAgentTheCallsEndInTheScoutsException depends on starting with none.
            AppDomain.CurrentDomain.SetData("MigrationAgent", null);
            m_scout = new WinAgentImpl();
            // The session key outlives the instance, so the tests rely on ending with Guid.Empty
            // to release whatever session an earlier test left open; without that, OpenSession
            // with a new key would throw.
            m_scout.EndSession(Guid.Empty);
        }

        public virtual void Dispose()
        {
            m_scout.EndSession(Guid.Empty);
            // Only IOException is swallowed, so a file still held open doesn't fail the test; the
            // folder is then left in the temp directory.
            try { Directory.Delete(m_temp, true); } catch (IOException) { }
        }
    }

    [Collection("scout")]
    public class SessionTests : ScoutTestBase
    {
        [Fact]
        public void ASessionKeepsTheScoutUntilItEnds()
        {
            Guid first = Guid.NewGuid(), second = Guid.NewGuid();
            m_scout.OpenSession(first);
            // Opening again with the same key is accepted: only a different key is refused while
            // the session lasts.
            m_scout.OpenSession(first);
            Assert.Throws<WinAgentAlreadyUsedException>(() => m_scout.OpenSession(second));
            // The key is the scout's, not the instance's.
            Assert.Throws<WinAgentAlreadyUsedException>(() => new WinAgentImpl().OpenSession(second));

            // Ending with the owning key frees the scout, so the second key now opens.
            m_scout.EndSession(first);
            m_scout.OpenSession(second);
        }

        [Fact]
        public void TheScoutConfigsSessionKeyOpensTheSession()
        {
            Guid key = Guid.NewGuid();
            // InitializeScout with a SessionKey already claims the scout: the same key then opens,
            // while any other key is refused.
            m_scout.InitializeScout(new MigrationParameters { SessionKey = key, SelectedPlatformConfig = "config" });
            m_scout.OpenSession(key);
            Assert.Throws<WinAgentAlreadyUsedException>(() => m_scout.OpenSession(Guid.NewGuid()));
        }
    }

    [Collection("scout")]
    public class HostInfoTests : ScoutTestBase
    {
        /// <summary>
        /// LoadXml throws on malformed text, so each test that parses GetHostInfo also checks that
        /// it is well-formed XML.
        /// </summary>
        private static XmlDocument load(string xml)
        {
            XmlDocument doc = new XmlDocument();
            doc.LoadXml(xml);
            return doc;
        }

        [Fact]
        public void HostInfoListsTheDetectedPanelsAndTheOs()
        {
            XmlDocument doc = load(m_scout.GetHostInfo());

            // Not the absent one, nor the one whose detection fails.
            XmlElement panel = (XmlElement)doc.SelectSingleNode("/scout-result/detected-panel");
            // The deprecated platform is left out as well, because the base class cleared its
            // flag, so the single panel must be TestPleskPlatform.
            Assert.Single(doc.SelectNodes("/scout-result/detected-panel").Cast<XmlNode>());
            Assert.Equal(TestPleskPlatform.ID, panel.GetAttribute("agent"));
            Assert.Equal("Test Plesk", panel.GetAttribute("name"));

            XmlElement os = (XmlElement)doc.SelectSingleNode("/scout-result/os-info");
            // The os attribute is Environment.OSVersion, a space, and then a bitness ending in
            // 32bit or 64bit.
            Assert.StartsWith(Environment.OSVersion.ToString() + " ", os.GetAttribute("os"));
            Assert.Matches("(32|64)bit$", os.GetAttribute("os"));
            XmlElement package = (XmlElement)os.SelectSingleNode("package-installed");
            Assert.Equal("plesk", package.GetAttribute("name"));
            // Name and version match TestPleskPlatform.PleskVersion 10.4.4, the only detected
            // platform with such a version.
            Assert.Equal("10.4.4", package.GetAttribute("version"));
            Assert.NotNull(doc.SelectSingleNode("/scout-result/remote-fs"));
        }

        [Fact]
        public void ADeprecatedPanelIsNoDetectedPanel()
        {
            // Even when detected, the deprecated platform stays out of the panel list, yet
            // PlatformDetected and PlatfromDeprecated both report it.
            TestDeprecatedPlatform.Detected = true;
            XmlDocument doc = load(m_scout.GetHostInfo());
            Assert.Equal(new[] { TestPleskPlatform.ID },
                doc.SelectNodes("/scout-result/detected-panel").Cast<XmlElement>().Select(e => e.GetAttribute("agent")));
            Assert.True(m_scout.PlatformDetected(TestDeprecatedPlatform.ID));
            Assert.True(m_scout.PlatfromDeprecated(TestDeprecatedPlatform.ID));
            Assert.False(m_scout.PlatfromDeprecated(TestPleskPlatform.ID));
        }

        [Fact]
        public void WithoutPlatformsTheHostInfoHasOnlyTheOs()
        {
            // A platforms folder that doesn't exist yields no platforms rather than an error, so
            // only the OS info is left.
            MigratorConfig.PlatformsDirectory = Path.Combine(m_temp, "no-such-folder");
            XmlDocument doc = load(m_scout.GetHostInfo());
            Assert.Null(doc.SelectSingleNode("/scout-result/detected-panel"));
            Assert.Null(doc.SelectSingleNode("//package-installed"));
            Assert.NotNull(doc.SelectSingleNode("/scout-result/os-info"));
        }

        [Fact]
        public void PlatformDetectedAsksThePlatformOfThatId()
        {
            // Ids are compared with case ignored.
            Assert.True(m_scout.PlatformDetected(TestPleskPlatform.ID.ToLowerInvariant()));
            // A platform that reports itself absent gives false.
            Assert.False(m_scout.PlatformDetected(AbsentPlatform.ID));
            Assert.False(m_scout.PlatformDetected("{00000000-0000-0000-0000-000000000000}"));
            // An exception from a platform's PlatformDetected reaches the caller unchanged,
            // message included, instead of counting as not detected.
            Assert.Equal("detection failed", Assert.Throws<InvalidOperationException>(() => m_scout.PlatformDetected(BrokenPlatform.ID)).Message);
            Assert.Throws<ArgumentException>(() => m_scout.PlatformDetected(""));
        }
    }

    [Collection("scout")]
    public class PlatformsManagerTests : ScoutTestBase
    {
        [Fact]
        public void PlatformsAreThePublicClassesTheManagerCanCreate()
        {
            // The manager creates one instance per public platform class it finds in the platforms
            // folder.
            List<IMigratorPlatform> platforms = MigratorPlatformsManager.GetMigratorPlatforms();
            // Single, because PlatformWithArguments inherits AbsentPlatform's id but is never
            // created, so that id appears only once.
            Assert.Single(platforms, p => p.PlatformID == AbsentPlatform.ID);
            Assert.Contains(platforms, p => p is TestPleskPlatform);
            Assert.Contains(platforms, p => p is BrokenPlatform);
            // GetPlatformByID ignores case and returns a platform even while its detection is off.
            Assert.IsType<TestDeprecatedPlatform>(MigratorPlatformsManager.GetPlatformByID(TestDeprecatedPlatform.ID.ToUpperInvariant()));
            Assert.Null(MigratorPlatformsManager.GetPlatformByID("{FFFFFFFF-0000-0000-0000-000000000000}"));
        }

        [Fact]
        public void FilesThatAreNoAssembliesAreSkipped()
        {
            string platforms = Path.Combine(m_temp, "platforms");
            Directory.CreateDirectory(platforms);
            // A .dll holding plain text is skipped rather than thrown on; as it is the only file,
            // the list is empty and nothing is detected.
            File.WriteAllText(Path.Combine(platforms, "broken.dll"), "not an assembly");
            MigratorConfig.PlatformsDirectory = platforms;
            Assert.Empty(MigratorPlatformsManager.GetMigratorPlatforms());
            Assert.False(m_scout.PlatformDetected(TestPleskPlatform.ID));
        }
    }

    [Collection("scout")]
    public class AgentTests : ScoutTestBase
    {
        [Fact]
        public void TheScoutHandsTheCallsOnToThePlatformsAgent()
        {
            Guid key = Guid.NewGuid();
            m_scout.OpenSession(key);
            // The platform is found by id and its agent is taken; every later call on the scout
            // goes to that TestAgent.
            m_scout.InitializeInternalAgent(TestPleskPlatform.ID);

            // True only because TestAgent.Initialize accepts the config string "config".
            Assert.True(m_scout.Initialize(new MigrationParameters { SelectedPlatformConfig = "config" }));
            Assert.Equal(TestPleskPlatform.ID, m_scout.PlatformID);
            // Version 1.2 and the Ready status both come from TestAgent, not from the scout.
            Assert.Equal(new Version(1, 2), m_scout.AgentVersion);
            Assert.Equal(AgentStatus.Ready, m_scout.Status);
            // The agent was made for the open session.
            Assert.Equal("<quick-info session=\"" + key + "\"/>", m_scout.GetQuickInfoXml());
            Assert.Equal("<ip-addresses accounts=\"a1\"/>", m_scout.GetIPAddressesXml("a1"));

            // The description comes back with the format id TestAgent set on it.
            DumpDescription dump = m_scout.InitializeDump(new DumpDescription(TestPleskPlatform.ID, new MigrationParameters()));
            Assert.Equal("test-format", dump.m_FormatID);
            dump = m_scout.PrepareDump(dump, "a1");
            Assert.Equal(AgentStatus.DumpReady, m_scout.Status);
            // The scout, not the agent, chose the dump folder: a new subfolder directly under
            // DumpTempDir, which TestAgent then filled.
            Assert.Equal(MigratorConfig.DumpTempDir, Path.GetDirectoryName(dump.m_RemoteNativeDumpDirectory));
            // RemoteFileList holds paths relative to the dump folder, including the one in the
            // content subfolder; the ordinal sort puts "content…" before "dump.xml" whatever the
            // listing order.
            Assert.Equal(new[] { Path.Combine("content", "site.zip"), "dump.xml" }, dump.RemoteFileList.OrderBy(f => f, StringComparer.Ordinal));
            Assert.Equal("<dump accounts=\"a1\"/>", File.ReadAllText(Path.Combine(dump.m_RemoteNativeDumpDirectory, "dump.xml")));
        }

        [Fact]
        public void DumpFoldersAreNamedByTheHourAndNumbered()
        {
            m_scout.InitializeInternalAgent(TestPleskPlatform.ID);
            // Group 1 is four digits and three two-digit fields joined by underscores, which the
            // test treats as the hour; group 3 is the optional bracketed number.
            Regex name = new Regex(@"^(\d{4}_\d\d_\d\d_\d\d)(\[(\d+)\])?$");

            // No dump folder yet: the hour alone.
            Match first = name.Match(Path.GetFileName(prepare()));
            Assert.True(first.Success);
            Assert.False(first.Groups[2].Success);
            string hour = first.Groups[1].Value;

            // Then one more than the highest number of the hour's folders; others don't count.
            Directory.CreateDirectory(Path.Combine(MigratorConfig.DumpTempDir, hour + "[3]"));
            Directory.CreateDirectory(Path.Combine(MigratorConfig.DumpTempDir, hour + "[x]"));
            Directory.CreateDirectory(Path.Combine(MigratorConfig.DumpTempDir, "2000_01_01_00[9]"));
            Match next = name.Match(Path.GetFileName(prepare()));
            // (A run across the hour's end starts again at 1.)
            Assert.Equal(next.Groups[1].Value == hour ? "4" : "1", next.Groups[3].Value);
            // The folder just made, hour[4], is now the highest, so the next one gets 5.
            Assert.Equal(next.Groups[1].Value == hour ? "5" : "2", name.Match(Path.GetFileName(prepare())).Groups[3].Value);
        }

        /// <summary>
        /// Prepares a dump with no accounts and returns the folder the scout chose for it.
        /// </summary>
        private string prepare()
        {
            return m_scout.PrepareDump(new DumpDescription(TestPleskPlatform.ID, new MigrationParameters()), "").m_RemoteNativeDumpDirectory;
        }

        [Fact]
        public void WithoutAnAgentTheCallsEndInTheScoutsException()
        {
            // The base class cleared the agent, so before InitializeInternalAgent every call fails
            // with the scout's own MigratorException.
            Assert.Contains("Agent is not deployed", Assert.Throws<MigratorException>(() => m_scout.GetQuickInfoXml()).Message);
            Assert.Contains("ERR_UNABLE_FIND_PLATFORM", Assert.Throws<MigratorException>(() => m_scout.InitializeInternalAgent("{FFFFFFFF-0000-0000-0000-000000000000}")).Message);
            Assert.Contains("platformID", Assert.Throws<MigratorException>(() => m_scout.InitializeInternalAgent("")).Message);
            // A platform that is not detected hands out no agent.
            Assert.Contains("Could not get Agent", Assert.Throws<MigratorException>(() => m_scout.InitializeInternalAgent(AbsentPlatform.ID)).Message);
            // Initialize needs an agent just like the other calls.
            Assert.Throws<MigratorException>(() => m_scout.Initialize(new MigrationParameters()));
            // SelectAgent is refused even with a detected platform.
            Assert.Throws<NotSupportedException>(() => m_scout.SelectAgent(TestPleskPlatform.ID));
        }
    }

    [Collection("scout")]
    public class LogTests : ScoutTestBase
    {
        [Fact]
        public void TheScoutHandsOverItsTraceAndAdminLogs()
        {
            // Init sets up the scout's logging, and the two extracts that follow empty whatever
            // earlier tests logged, so the checks below see only this test's entries.
            WinAgentImpl.Init();
            m_scout.ExtractLogText(LogCategory.Trace);
            m_scout.ExtractLogText(LogCategory.Admin);

            m_scout.OpenSession(Guid.NewGuid());
            // Written at LogLevel.Admin, which must reach the admin category only.
            Logger.Admin("for the administrator");

            LogData[] trace = m_scout.ExtractLogText(LogCategory.Trace);
            Assert.Contains(trace, d => d.Message == "MSG_OPEN_SESSION_KEY");
            Assert.DoesNotContain(trace, d => d.Level == LogLevel.Admin);
            Assert.Equal("for the administrator", Assert.Single(m_scout.ExtractLogText(LogCategory.Admin)).Message);
            // Extracting takes the entries out, so a second extract right after finds the admin
            // log empty.
            Assert.Empty(m_scout.ExtractLogText(LogCategory.Admin));
        }
    }
}
