/*
 * Tests ixvarel's static Logger. The cases cover which levels reach the trace and admin writers,
 * the file writers' line formats, and how AddLogWriter treats a repeated name or type. They also
 * cover IgnoreError's warning and the session-scoped handlers for errors, warnings and infos. Each
 * test adds its own writers or opens its own session and removes or closes them in finally, so the
 * next test starts from the same static state.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using System.Reflection;
using ixvarel.Logger;
using Xunit;
using IxLogger = ixvarel.Logger.Logger;

namespace ixvarel.Tests
{
	// The logger's writers and sessions are static: every class that logs or adds writers shares this collection.
	[CollectionDefinition("ixvarel logger")]
	public class LoggerCollection { }

	[Collection("ixvarel logger")]
	public class LoggerTests
	{
		[Fact]
		public void LevelsReachTheirMemoryWriters()
		{
			TraceMemoryLogWriter trace = new TraceMemoryLogWriter("test-trace");
			AdminMemoryLogWriter admin = new AdminMemoryLogWriter("test-admin");
			// AddLogWriter returns the writer it keeps; here that is the new one, as no writer of
			// these names or types is registered.
			Assert.Same(trace, IxLogger.AddLogWriter(trace));
			Assert.Same(admin, IxLogger.AddLogWriter(admin));
			try {
				// Null details are accepted.
				IxLogger.Trace("t", null);
				IxLogger.Debug("d");
				IxLogger.Info("i", "more");
				IxLogger.Warning("w");
				IxLogger.Error("e", new InvalidOperationException("boom"));
				IxLogger.Admin("a");

				// The trace writer gets every level except Admin, in call order; the admin writer
				// gets only Admin.
				LogData[] traced = trace.ExtractAll();
				Assert.Equal(new[] { "Trace:t", "Debug:d", "Info:i", "Warning:w", "Error:e" },
					traced.Select(l => l.Level + ":" + l.Message));
				Assert.Equal("more", traced[2].DetailMessage);
				// An exception passed to Error ends up in the details with its type and message.
				Assert.Contains("InvalidOperationException: boom", traced[4].DetailMessage);
				// ExtractAll empties the writer, so a second call finds nothing.
				Assert.Empty(trace.ExtractAll());
				// An entry with details but no message is kept.
				IxLogger.Info(null, "details only");
				LogData detailsOnly = Assert.Single(trace.ExtractAll());
				Assert.Null(detailsOnly.Message);
				Assert.Equal("details only", detailsOnly.DetailMessage);

				LogData adminEntry = Assert.Single(admin.ExtractAll());
				Assert.Equal(LogLevel.Admin, adminEntry.Level);
				Assert.Equal("a", adminEntry.Message);
			} finally {
				// Writers are removed by type in finally, so a failed assertion leaves no writer
				// behind for the next test.
				IxLogger.RemoveLogWriter(typeof(TraceMemoryLogWriter));
				IxLogger.RemoveLogWriter(typeof(AdminMemoryLogWriter));
			}
		}

		[Fact]
		public void FileWritersSplitLevelsAndKeepTheirLineFormats()
		{
			string dir = Path.Combine(Path.GetTempPath(), "ixvarel-log-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(dir);
			IxLogger.AddLogWriter(new TraceFileLogWriter("test-trace-file", Path.Combine(dir, "trace.log")));
			IxLogger.AddLogWriter(new AdminFileLogWriter("test-admin-file", Path.Combine(dir, "admin.log")));
			try {
				// A fixed timestamp keeps the expected lines independent of the clock.
				DateTime at = new DateTime(2024, 1, 2, 3, 4, 5, 678);
				IxLogger.Log(new LogData(LogLevel.Info, "started", null, at));
				IxLogger.Log(new LogData(LogLevel.Error, "failed", "line1" + Environment.NewLine + "line2", at));
				IxLogger.Log(new LogData(LogLevel.Admin, "copyright", null, at));

				string pid = Process.GetCurrentProcess().Id.ToString();
				// Trace lines read [date time.milliseconds|process id] Level: message, with any
				// details in parentheses and their line breaks turned into spaces; the Admin entry
				// stays out of this file.
				Assert.Equal(new[] {
					"[2024-01-02 03:04:05.678|" + pid + "] Info: started",
					"[2024-01-02 03:04:05.678|" + pid + "] Error: failed ( line1 line2 )" },
					File.ReadAllLines(Path.Combine(dir, "trace.log")));
				// The admin file writes month/day/year and seconds, then " : " and the message,
				// and holds only the Admin entry.
				Assert.Equal(new[] { "01/02/2024 03:04:05 : copyright" }, File.ReadAllLines(Path.Combine(dir, "admin.log")));
			} finally {
				IxLogger.RemoveLogWriter(typeof(TraceFileLogWriter));
				IxLogger.RemoveLogWriter(typeof(AdminFileLogWriter));
				Directory.Delete(dir, true);
			}
		}

		[Fact]
		public void AddLogWriterKeepsTheFirstWriterOfANameOrType()
		{
			// A null writer is refused with ArgumentNullException.
			Assert.Throws<ArgumentNullException>(() => IxLogger.AddLogWriter(null));
			TraceMemoryLogWriter first = new TraceMemoryLogWriter("dup");
			IxLogger.AddLogWriter(first);
			try {
				// Same type but another name: the first writer is returned and the new one
				// dropped, so "other" is never registered.
				Assert.Same(first, IxLogger.AddLogWriter(new TraceMemoryLogWriter("other")));
				// Same name but another type: the first writer wins again and no admin writer is
				// added.
				Assert.Same(first, IxLogger.AddLogWriter(new AdminMemoryLogWriter("dup")));
				Assert.Same(first, Assert.Single(IxLogger.GetLogWriters(typeof(TraceMemoryLogWriter))));
				Assert.Empty(IxLogger.GetLogWriters(typeof(AdminMemoryLogWriter)));
				Assert.Null(IxLogger.GetLogWriter("other"));
			} finally {
				IxLogger.RemoveLogWriter(typeof(TraceMemoryLogWriter));
			}
			// Removing by type also freed the name.
			Assert.Null(IxLogger.GetLogWriter("dup"));
		}

		[Fact]
		public void IgnoreErrorLogsAWarningWithTheInnerMessages()
		{
			TraceMemoryLogWriter trace = new TraceMemoryLogWriter("test-ignore");
			IxLogger.AddLogWriter(trace);
			try {
				// The wrapper holds an IOException, which holds an inner exception of its own.
				Exception ex = new TargetInvocationException(new IOException("outer", new Exception("inner")));
				IxLogger.IgnoreError("reading", ex);

				LogData entry = Assert.Single(trace.ExtractAll());
				Assert.Equal(LogLevel.Warning, entry.Level);
				// The message embeds the whole exception's ToString, while the details skip the
				// wrapper and give the IOException's message, a fixed heading, then the inner
				// message, each ending in a newline.
				Assert.Equal("Exception ignored: reading ( " + ex + " )", entry.Message);
				string nl = Environment.NewLine;
				Assert.Equal("outer" + nl + "Additional error information:" + nl + "inner" + nl, entry.DetailMessage);
			} finally {
				IxLogger.RemoveLogWriter(typeof(TraceMemoryLogWriter));
			}
		}

		[Theory]
		[InlineData(false)]
		[InlineData(true)]
		public void ProcessErrorRethrowsUnlessAHandlerCancels(bool cancel)
		{
			InvalidOperationException ex = new InvalidOperationException("x");
			// Handlers are attached inside a session, so closing it in finally takes this test's
			// handlers away again.
			IxLogger.OpenSession();
			try {
				// With no handler attached, ProcessError rethrows the very same exception object.
				Assert.Same(ex, Assert.Throws<InvalidOperationException>(() => IxLogger.ProcessError(ex)));

				List<Exception> seen = new List<Exception>();
				// This handler throws; that exception is swallowed and the next handler still
				// runs, as the two entries in seen show.
				IxLogger.OnError += (u, a) => { seen.Add(a.Error); throw new Exception("faulty handler"); };
				// The error is rethrown unless a handler sets Canceled.
				IxLogger.OnError += (u, a) => { seen.Add(a.Error); a.Canceled = cancel; };
				if (cancel)
					IxLogger.ProcessError(ex);
				else
					Assert.Same(ex, Assert.Throws<InvalidOperationException>(() => IxLogger.ProcessError(ex)));
				Assert.Equal(new[] { ex, ex }, seen);
			} finally {
				IxLogger.CloseSession();
			}
		}

		[Fact]
		public void RegisteredErrorsStopAtTheFirstOneNotCancelled()
		{
			Exception e1 = new Exception("1"), e2 = new Exception("2"), e3 = new Exception("3");
			List<Exception> seen = new List<Exception>();
			object userData = null;
			IxLogger.OpenSession();
			try {
				// Cancels every error except e2.
				IxLogger.OnError += (u, a) => { seen.Add(a.Error); userData = u; a.Canceled = a.Error != e2; };
				IxLogger.RegisterError(e1);
				IxLogger.RegisterError(e2);
				IxLogger.RegisterError(e3);

				// Registered errors are offered in order; e2 isn't cancelled, so it is thrown and
				// e3 is never offered, and the argument reaches handlers as their first parameter.
				Assert.Same(e2, Assert.Throws<Exception>(() => IxLogger.ProcessRegisteredErrors("ctx")));
				Assert.Equal(new[] { e1, e2 }, seen);
				Assert.Equal("ctx", userData);

				// After a reset nothing is pending, so processing calls no handler and throws
				// nothing.
				IxLogger.ResetRegistredErrors();
				IxLogger.ProcessRegisteredErrors();
				Assert.Equal(2, seen.Count);
			} finally {
				IxLogger.CloseSession();
			}
		}

		[Fact]
		public void ClosedSessionHandsItsErrorsButNotItsHandlersToTheParent()
		{
			Exception ex = new Exception("nested");
			List<Exception> outerSeen = new List<Exception>();
			bool innerCalled = false;
			IxLogger.OpenSession();
			try {
				IxLogger.OnError += (u, a) => { outerSeen.Add(a.Error); a.Canceled = true; };
				IxLogger.OpenSession();
				// This handler belongs to the inner session only.
				IxLogger.OnError += (u, a) => { innerCalled = true; a.Canceled = true; };
				IxLogger.RegisterError(ex);
				// Closing the inner session moves its pending error to the outer one, but its
				// handler is dropped.
				IxLogger.CloseSession();

				IxLogger.ProcessRegisteredErrors();
				Assert.Equal(new[] { ex }, outerSeen);
				Assert.False(innerCalled);
				// Cleared so the session closed in finally keeps nothing pending.
				IxLogger.ResetRegistredErrors();
			} finally {
				IxLogger.CloseSession();
			}
		}

		[Fact]
		public void WarningsAndInfosGoToTheWarningHandlers()
		{
			Exception w1 = new Exception("w1"), w2 = new Exception("w2"), info = new Exception("info");
			List<Exception> seen = new List<Exception>();
			bool infoHandlerCalled = false;
			IxLogger.OpenSession();
			try {
				// Without a handler, a warning is rethrown just like an error.
				Assert.Same(w1, Assert.Throws<Exception>(() => IxLogger.ProcessWarning(w1)));

				IxLogger.OnWarning += (u, a) => { seen.Add(a.Error); a.Canceled = true; };
				// Registered infos are offered to the warning handlers, not to OnInfo, which is
				// why infoHandlerCalled stays false.
				IxLogger.OnInfo += (u, a) => infoHandlerCalled = true;
				IxLogger.ProcessWarning(w1);
				IxLogger.RegisterWarning(w2);
				IxLogger.ProcessRegisteredWarnings();
				IxLogger.RegisterInfo(info);
				IxLogger.ProcessRegisteredInfos(null);

				Assert.Equal(new[] { w1, w2, info }, seen);
				Assert.False(infoHandlerCalled);
				IxLogger.ResetRegistredWarnings();
				IxLogger.ResetRegistredInfos();
			} finally {
				IxLogger.CloseSession();
			}
		}
	}
}
