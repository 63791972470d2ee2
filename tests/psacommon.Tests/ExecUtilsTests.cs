using System;
using System.Collections;
using System.ComponentModel;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using psacommon;
using Xunit;

namespace psacommon.Tests
{
	// execExtUtil runs COMSPEC with "/c <command line>"; here COMSPEC is a small script that hands
	// the command line to /bin/sh, which stands where cmd.exe stands on Windows.
	public class ExecUtilsTests : IDisposable
	{
		readonly string dir = Path.Combine(Path.GetTempPath(), "psacommon-ex-" + Guid.NewGuid().ToString("N"));
		readonly string oldComspec = Environment.GetEnvironmentVariable("COMSPEC");

		public ExecUtilsTests()
		{
			Directory.CreateDirectory(dir);
			string shell = Path.Combine(dir, "cmd.sh");
			File.WriteAllText(shell, "#!/bin/sh\n[ \"$1\" = /c ] && shift\nexec /bin/sh -c \"$1\"\n");
			Process.Start("chmod", "+x \"" + shell + "\"").WaitForExit();
			Environment.SetEnvironmentVariable("COMSPEC", shell);
		}

		public void Dispose()
		{
			Environment.SetEnvironmentVariable("COMSPEC", oldComspec);
			Directory.Delete(dir, true);
		}

		[Fact]
		public void OutputJoinsStdoutAndStderrAndKeepsExitCode()
		{
			ExecUtils.ExecResult r = ExecUtils.execExtUtil("", "printf ok; printf warn >&2; exit 3");
			Assert.Equal(3, r.ExitCode);
			Assert.Equal("ok" + Environment.NewLine + "-----" + Environment.NewLine + "warn", r.OutputString);

			r = ExecUtils.execExtUtil("/bin/echo", "hello");
			Assert.Equal(0, r.ExitCode);
			Assert.Equal("hello\n", r.OutputString);
		}

		// A child that fills the stderr pipe before it ends its stdout still runs to its end.
		[Fact]
		public void ALongStderrDoesNotBlockTheChild()
		{
			Task<ExecUtils.ExecResult> run = Task.Run(() => ExecUtils.execExtUtil("", "printf '%0200000d' 0 >&2; printf ok"));
			Assert.True(run.Wait(60000));
			Assert.StartsWith("ok" + Environment.NewLine + "-----" + Environment.NewLine + "000", run.Result.OutputString);
		}

		[Fact]
		public void InputEnvironmentAndWorkingDirectoryReachTheChild()
		{
			Hashtable envs = new Hashtable();
			envs["PSA_TEST_VALUE"] = "v1";
			ExecUtils.ExecResult r = ExecUtils.execExtUtil("", "cat; echo ' '$PSA_TEST_VALUE; pwd", "from stdin", envs, false, dir);
			Assert.Equal(0, r.ExitCode);
			Assert.Equal("from stdin v1\n" + dir + "\n", r.OutputString);
		}

		[Fact]
		public void ExecUtilDecodesUtf8AndThrowsOnNonzeroExit()
		{
			// execUtil writes the input and reads the output as UTF-8 whatever the locale; the child
			// sees the end of its input.
			string text = "\u00e9t\u00e9 \u043f\u0440\u0438\u0432\u0435\u0442";
			Task<string> run = Task.Run(() => ExecUtils.execUtil("", "cat", text, null));
			Assert.True(run.Wait(TimeSpan.FromSeconds(30)), "child still waits for the end of its input");
			Assert.Equal(text, run.Result);
			Exception e = Assert.Throws<Exception>(() => ExecUtils.execUtil("", "echo broken >&2; exit 1"));
			Assert.Contains("broken", e.Message);
		}

		[Fact]
		public void MissingShellFailsToStart()
		{
			Environment.SetEnvironmentVariable("COMSPEC", Path.Combine(dir, "no-such-shell"));
			Assert.Throws<Win32Exception>(() => ExecUtils.execExtUtil("", "true"));
		}

		[Theory]
		[InlineData("plain", "plain")]
		[InlineData("", "\"\"")]
		[InlineData(@"a b\", @"""a b\\""")]
		[InlineData(@"a""b", @"""a\""b""")]
		[InlineData(@"x\y z", @"""x\y z""")]
		public void ArgumentIsQuotedOnlyWhenNeeded(string arg, string expected)
		{
			Assert.Equal(expected, ExecUtils.escapeCmdArgument(arg));
		}

		// cmd.exe counts every quote, escaped ones too: after an odd count a special character
		// outside the quoted token gets a quote before it, and one inside after an even count a caret.
		[Theory]
		[InlineData(@"a & b", @"a & b")]
		[InlineData(@"""a\""b"" & c", @"""a\""b"" ""& c")]
		[InlineData(@"""x\""y&z""", @"""x\""y^&z""")]
		public void CommandLineKeepsCmdQuoteParity(string line, string expected)
		{
			Assert.Equal(expected, ExecUtils.escapeCmdLine(line));
		}
	}
}
