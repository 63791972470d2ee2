/*
 * Checks the static migrator Logger: which levels reach trace and admin writers, errors registered
 * for later and handed to OnError handlers, and whether Msc.HandleException logs and rethrows.
 * Writers are registered under GUID-suffixed names because the logger keeps them by name across
 * tests, and a name already there returns the writer already registered. Tests that register
 * errors close the session in finally so that nothing carries over.
 */
using System;
using System.Collections.Generic;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using Xunit;
using MigratorLogger = ForeignMigratorCore.Logger.Logger;

namespace ForeignMigratorCore.Tests
{
    // The migrator's logger is static: its tests run one after another.
    [Collection("migrator logger")]
    public class LoggerTests
    {
        static T Writer<T>(T writer) where T : AbstractLogWriter
        {
            // AddLogWriter returns the writer kept under that name, cast back to the caller's
            // type; with a new name this is the argument itself.
            return (T)MigratorLogger.AddLogWriter(writer);
        }

        [Fact]
        public void TraceAndAdminWritersSplitTheLevelsAndHandThemOver()
        {
            string id = Guid.NewGuid().ToString("N");
            TraceMemoryLogWriter trace = Writer(new TraceMemoryLogWriter("trace-" + id));
            AdminMemoryLogWriter admin = Writer(new AdminMemoryLogWriter("admin-" + id));
            // A second writer of a name already there is not added.
            Assert.Same(trace, MigratorLogger.AddLogWriter(new TraceMemoryLogWriter("trace-" + id)));

            MigratorLogger.Debug("d");
            MigratorLogger.Warning("w", "details");
            MigratorLogger.Error("e", new InvalidOperationException("boom"));
            MigratorLogger.Admin("a");

            // ExtractAll returns the entries and clears them, so the check at the end of the test
            // finds none.
            LogData[] traced = trace.ExtractAll();
            // The trace writer gets Debug, Warning and Error but not Admin, which only the admin
            // writer receives.
            Assert.Equal(new[] { LogLevel.Debug, LogLevel.Warning, LogLevel.Error }, Array.ConvertAll(traced, d => d.Level));
            Assert.Equal("details", traced[1].DetailMessage);
            Assert.Contains("boom", traced[2].DetailMessage);
            Assert.Equal("a", Assert.Single(admin.ExtractAll()).Message);
            Assert.Empty(trace.ExtractAll());
        }

        [Fact]
        public void RegisteredErrorsGoToHandlersAndTheFirstUncanceledIsThrown()
        {
            var first = new ApplicationException("first");
            var second = new ApplicationException("second");
            var seen = new List<Exception>();
            // Records every error passed to it and cancels only the first.
            ErrorEventHandler handler = (sender, args) => { seen.Add(args.Error); args.Canceled = args.Error == first; };

            MigratorLogger.OnError += handler;
            try
            {
                MigratorLogger.RegisterError(first);
                MigratorLogger.RegisterError(second);
                // ProcessRegisteredErrors hands each error to OnError in order and throws the
                // first one not canceled: first is canceled, so second is thrown, and the handler
                // has seen both.
                Assert.Same(second, Assert.Throws<ApplicationException>(() => MigratorLogger.ProcessRegisteredErrors()));
                Assert.Equal(new Exception[] { first, second }, seen);

                // Closing the session drops what was registered in it.
                MigratorLogger.CloseSession();
                // After CloseSession nothing is registered, so the handler is not called and
                // nothing is thrown.
                MigratorLogger.ProcessRegisteredErrors();
                Assert.Equal(2, seen.Count);
            }
            finally
            {
                MigratorLogger.OnError -= handler;
                // Also closed in finally so that errors registered here do not reach later tests.
                MigratorLogger.CloseSession();
            }
        }

        [Fact]
        public void HandleExceptionLogsAndThrowsOnlyWhenAsked()
        {
            TraceMemoryLogWriter trace = Writer(new TraceMemoryLogWriter("msc-" + Guid.NewGuid().ToString("N")));
            var error = new MigratorException("failed", new InvalidOperationException("cause"));

            // With both flags false, nothing is logged and nothing is thrown.
            Msc.HandleException(error, false, false);
            Assert.Empty(trace.ExtractAll());

            // With both true, the same exception instance is rethrown and logged once at Error
            // level, with the cause in its detail.
            Assert.Same(error, Assert.Throws<MigratorException>(() => Msc.HandleException(error, true, true)));
            LogData logged = Assert.Single(trace.ExtractAll());
            Assert.Equal(LogLevel.Error, logged.Level);
            Assert.Equal("failed", logged.Message);
            Assert.Contains("cause", logged.DetailMessage);
        }
    }
}
