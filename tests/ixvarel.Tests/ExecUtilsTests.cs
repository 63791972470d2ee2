/*
 * Checks ExecUtils' process helpers and its cmd escaping, running on Linux. Tests that pass an
 * empty utility name hand their second argument to the script as a sh command line, while the
 * others call /bin/echo directly. They cover output capture, the stdout and stderr join, exit
 * codes, input, environment and working folder, and a child that fills its stderr pipe.
 */
using System;
using System.Collections;
using System.Diagnostics;
using System.IO;
using System.Threading.Tasks;
using Xunit;

namespace ixvarel.Tests
{
	public class ExecUtilsTests
	{
		static readonly string Dir = Path.Combine(Path.GetTempPath(), "ixvarel-exec-" + Guid.NewGuid().ToString("N"));

		// execExtUtil starts %COMSPEC% with "/c <line>"; on Linux a small sh script takes cmd's place and runs the line.
		static ExecUtilsTests()
		{
			Directory.CreateDirectory(Dir);
			string shell = Path.Combine(Dir, "cmd.sh");
			// The script drops its first argument, the /c, and runs the rest, joined by spaces,
			// with sh -c; exec passes on the child's exit code and streams.
			File.WriteAllText(shell, "#!/bin/sh\nshift\nexec /bin/sh -c \"$*\"\n");
			// The script must be executable before Process can start it; waiting makes sure the
			// mode is set before COMSPEC points at it.
			using (Process chmod = Process.Start("/bin/chmod", "+x " + shell))
				chmod.WaitForExit();
			// Set for the whole process and never restored; every test in this class relies on it.
			Environment.SetEnvironmentVariable("COMSPEC", shell);
		}

		[Fact]
		public void RunsAUtilityAndReturnsItsOutput()
		{
			ExecUtils.ExecResult res = ExecUtils.execExtUtil("/bin/echo", "hello world");
			Assert.Equal(0, res.ExitCode);
			Assert.Equal("hello world\n", res.OutputString);
		}

		[Fact]
		public void JoinsStderrAfterStdoutAndKeepsTheExitCode()
		{
			ExecUtils.ExecResult res = ExecUtils.execExtUtil("", "echo out; echo err >&2; exit 3");
			Assert.Equal(3, res.ExitCode);
			string nl = Environment.NewLine;
			// Stdout comes first, then a line of five dashes, then stderr, joined with
			// Environment.NewLine, while each stream keeps sh's own \n endings.
			Assert.Equal("out\n" + nl + "-----" + nl + "err\n", res.OutputString);
		}

		// A child that fills the stderr pipe before it ends its stdout still runs to its end.
		[Fact]
		public void ALongStderrDoesNotBlockTheChild()
		{
			// Writes 200000 zeros to stderr, more than a pipe holds; if stderr were only read
			// after stdout had ended, the child would block on that write and never print ok.
			Task<ExecUtils.ExecResult> run = Task.Run(() => ExecUtils.execExtUtil("", "printf '%0200000d' 0 >&2; printf ok"));
			// Runs on a task with a 60-second limit, so a deadlock fails the test instead of
			// hanging it.
			Assert.True(run.Wait(60000));
			Assert.StartsWith("ok" + Environment.NewLine + "-----" + Environment.NewLine + "000", run.Result.OutputString);
		}

		[Fact]
		public void PassesInputEnvironmentAndWorkingFolder()
		{
			Hashtable envs = new Hashtable();
			envs["GREETING"] = "wörld";
			// The third argument reaches the child on stdin and the hashtable is added to its
			// environment; cat prints the input without a newline, so it runs straight into the
			// echo, and the non-ASCII letters check both paths.
			ExecUtils.ExecResult res = ExecUtils.execExtUtil("", "cat; echo $GREETING; pwd", "héllo ", envs, true, Dir);
			Assert.Equal(0, res.ExitCode);
			Assert.Equal("héllo wörld\n" + Dir + "\n", res.OutputString);
		}

		[Fact]
		public void ExecUtilThrowsOnAFailingExitCode()
		{
			Assert.Equal("ok\n", ExecUtils.execUtil("/bin/echo", "ok"));
			// On a nonzero exit, execUtil throws a plain Exception whose message starts with the
			// exit code and ends with the output.
			Exception ex = Assert.Throws<Exception>(() => ExecUtils.execUtil("", "echo bad; exit 2"));
			Assert.StartsWith("Error (2) in execute", ex.Message);
			Assert.EndsWith("bad\n", ex.Message);
		}

		/// <summary>
		/// An argument is left bare unless it needs quoting; an empty one becomes a pair of quotes
		/// so it still counts as an argument.
		/// </summary>
		[Theory]
		[InlineData("plain", "plain")]
		[InlineData("", "\"\"")]
		[InlineData("a\\\"b c\\", "\"a\\\\\\\"b c\\\\\"")]
		public void EscapesAnArgumentOnlyWhenNeeded(string arg, string expected)
		{
			// Third case: the space forces quotes, the backslash before the quote is doubled and
			// the quote escaped, and the trailing backslash is doubled so it doesn't escape the
			// closing quote.
			Assert.Equal(expected, ExecUtils.escapeCmdArgument(arg));
		}

		/// <summary>
		/// In the first line the &amp; sits between two quotes and stays; in the second the
		/// backslash-escaped quote still counts, so the &amp; follows two quotes and gets a caret.
		/// </summary>
		[Theory]
		[InlineData("\"a&b\" c", "\"a&b\" c")]
		[InlineData("\"a\\\"b&c\"", "\"a\\\"b^&c\"")]
		[InlineData("\"a\\\"b\" | c", "\"a\\\"b\" \"| c")]
		public void EscapesSpecialCharactersByQuoteCount(string line, string expected)
		{
			Assert.Equal(expected, ExecUtils.escapeCmdLine(line));
		}
	}
}
