/*
 * Defines platform plug-ins with fixed ids, one for each case the scout tests need.
 * TestPleskPlatform is always detected and hands out a working TestAgent. TestDeprecatedPlatform
 * implements the deprecated interface and is detected only while its static flag is set.
 * AbsentPlatform is never detected and refuses an agent, and BrokenPlatform throws from both
 * detection and GetAgent. TestAgent keeps the session key it was made for, reports Ready until it
 * has written a small dump into the folder its caller puts in the description, and then reports
 * DumpReady.
 */
using System;
using System.IO;
using ForeignMigratorCore;

namespace WinAgent.Tests
{
    // Platform plug-ins for the scout to find: this assembly's folder is the tests' platforms folder.

    public class TestPleskPlatform : IPleskMigrationPlatform
    {
        /// <summary>
        /// The scout tests also pass these ids in lower and upper case to check that lookup ignores
        /// case.
        /// </summary>
        public const string ID = "{0A1B2C3D-0000-4000-8000-00000000A001}";

        public string PlatformID { get { return ID; } }
        public string PlatformName { get { return "Test Plesk"; } }
        public string PlatformDescription { get { return "Migration from a test panel"; } }
        public bool PlatformDetected { get { return true; } }
        public Version AgentVersion { get { return new Version(1, 2); } }
        /// <summary>
        /// Appears in the host info as the version of the package-installed element.
        /// </summary>
        public Version PleskVersion { get { return new Version(10, 4, 4); } }

        public IAgent GetAgent(Guid sessionKey)
        {
            return new TestAgent(sessionKey);
        }
    }

    public class TestDeprecatedPlatform : IDeprecatedPleskMigratorPlatform
    {
        public const string ID = "{0A1B2C3D-0000-4000-8000-00000000A002}";
        /// <summary>
        /// Static so a test can switch detection on before the scout creates its own instance; the
        /// test base resets it to false.
        /// </summary>
        public static bool Detected;

        public string PlatformID { get { return ID; } }
        public string PlatformName { get { return "Old Plesk"; } }
        public string PlatformDescription { get { return "Deprecated"; } }
        public bool PlatformDetected { get { return Detected; } }
        /// <summary>
        /// Throws, yet the tests that detect this platform pass, so neither the host info nor the
        /// deprecated check reads it.
        /// </summary>
        public Version AgentVersion { get { throw new NotSupportedException(); } }
        public Version PleskVersion { get { return new Version(8, 4); } }

        public IAgent GetAgent(Guid sessionKey)
        {
            throw new NotSupportedException();
        }
    }

    public class AbsentPlatform : IMigratorPlatform
    {
        public const string ID = "{0A1B2C3D-0000-4000-8000-00000000A003}";

        public string PlatformID { get { return ID; } }
        public string PlatformName { get { return "Absent"; } }
        public string PlatformDescription { get { return "Not on this host"; } }
        public bool PlatformDetected { get { return false; } }
        public Version AgentVersion { get { return new Version(1, 0); } }

        public IAgent GetAgent(Guid sessionKey)
        {
            // The scout's caller sees this text: the agent test looks for "Could not get Agent" in
            // the message.
            throw new MigratorException("Could not get Agent for Platform (Absent)");
        }
    }

    public class BrokenPlatform : IMigratorPlatform
    {
        public const string ID = "{0A1B2C3D-0000-4000-8000-00000000A004}";

        public string PlatformID { get { return ID; } }
        public string PlatformName { get { return "Broken"; } }
        public string PlatformDescription { get { return "Detection fails"; } }
        /// <summary>
        /// The host-info tests expect exactly this message to come out of PlatformDetected.
        /// </summary>
        public bool PlatformDetected { get { throw new InvalidOperationException("detection failed"); } }
        public Version AgentVersion { get { return new Version(1, 0); } }

        public IAgent GetAgent(Guid sessionKey)
        {
            throw new InvalidOperationException("detection failed");
        }
    }

    // No public parameterless constructor: the platforms manager cannot create it.
    public class PlatformWithArguments : AbsentPlatform
    {
        public PlatformWithArguments(int unused)
        {
        }
    }

    public class TestAgent : IAgent
    {
        private readonly Guid m_sessionKey;
        /// <summary>
        /// Starts Ready; only PrepareDump moves it to DumpReady.
        /// </summary>
        private AgentStatus m_status = AgentStatus.Ready;

        public TestAgent(Guid sessionKey)
        {
            m_sessionKey = sessionKey;
        }

        public bool Initialize(MigrationParameters param)
        {
            // Accepts only the exact string "config"; any other value, null included, gives false.
            return param.SelectedPlatformConfig == "config";
        }

        public DumpDescription InitializeDump(DumpDescription dumpDesc)
        {
            dumpDesc.m_FormatID = "test-format";
            return dumpDesc;
        }

        /// <summary>Writes two files into the dump folder the scout chose.</summary>
        public DumpDescription PrepareDump(DumpDescription dumpDesc, string selectedAccounts)
        {
            // The folder comes from the caller; creating its content subfolder creates the folder
            // itself too, so the caller doesn't have to.
            string directory = dumpDesc.m_RemoteNativeDumpDirectory;
            Directory.CreateDirectory(Path.Combine(directory, "content"));
            File.WriteAllText(Path.Combine(directory, "dump.xml"), "<dump accounts=\"" + selectedAccounts + "\"/>");
            File.WriteAllText(Path.Combine(directory, "content", "site.zip"), "zip");
            // Set only after both files are written, so DumpReady means the dump is on disk.
            m_status = AgentStatus.DumpReady;
            return dumpDesc;
        }

        public string PlatformID { get { return TestPleskPlatform.ID; } }
        public Version AgentVersion { get { return new Version(1, 2); } }

        public string GetQuickInfoXml()
        {
            // Echoes the key so tests can see which session the agent was made for.
            return "<quick-info session=\"" + m_sessionKey + "\"/>";
        }

        public string GetIPAddressesXml(string selectedAccounts)
        {
            return "<ip-addresses accounts=\"" + selectedAccounts + "\"/>";
        }

        public AgentStatus Status { get { return m_status; } }
    }
}
