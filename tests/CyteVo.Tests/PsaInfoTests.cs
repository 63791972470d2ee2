using System;
using System.Collections.Generic;
using System.IO;
using System.Reflection;
using CyteVo;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace CyteVo.Tests
{
    // The loggers, Psafactory and Mono's registry are static: these tests run one after another.
    [Collection("psa info")]
    public class PsaInfoTests
    {
        public static IEnumerable<object[]> Versions()
        {
            yield return new object[] { new Func<PsaInfoBase>(() => new PsaInfo104<psa104dumpagent.PsaDumpEnv>(new MigrationParameters())) };
            yield return new object[] { new Func<PsaInfoBase>(() => new PsaInfo110<psa110dumpagent.PsaDumpEnv>(new MigrationParameters())) };
        }

        [Theory]
        [MemberData(nameof(Versions))]
        public void TheVersionsEnvIsMadeAndOpensThePsaDatabaseLoggingIntoTheMigratorsLog(Func<PsaInfoBase> newPsaInfo)
        {
            // Mono's registry in an empty folder of this run (or the one Mono read first, whose panel key
            // PsaPanel.Leave takes away): the panel is not installed.
            string registry = Path.Combine(Path.GetTempPath(), "cytevo-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(registry);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
            TraceMemoryLogWriter log = (TraceMemoryLogWriter)MigratorLogger.AddLogWriter(new TraceMemoryLogWriter("cytevo-tests"));
            log.ExtractAll();

            TargetInvocationException e = Assert.Throws<TargetInvocationException>(() => newPsaInfo());

            // The env's constructor ran and asked Psafactory for the psa database.
            Assert.Contains("psadumpagent.DumpEnv..ctor", e.InnerException.StackTrace);
            Assert.Equal("Cannot load psa factory [Plesk not found!]", e.InnerException.Message);
            // What the ixvarel logger got on the way is in the migrator's log, at its level.
            LogData[] entries = log.ExtractAll();
            Assert.Contains(entries, d => d.Level == LogLevel.Debug && d.Message == "loadPsaFactory");
            Assert.Contains(entries, d => d.Level == LogLevel.Info && d.Message == "Zalnotor not detected");
            Assert.Contains(entries, d => d.Level == LogLevel.Error && d.Message == e.InnerException.Message);
        }
    }
}
