/*
 * Starts a copy of a built program under Mono and captures its exit code and combined output. Run
 * finds the program's build folder from the test assembly's own location. It copies that whole
 * folder into a fresh temporary one, so each run has its own Mail.config and files. It then starts
 * mono with the given arguments, working folder and extra environment, and waits up to two
 * minutes.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;

namespace PSAMailbackup.Tests
{
	/// <summary>
	/// Runs a built mail program under Mono from a copy of its output folder, with Mail.config
	/// beside it.
	/// </summary>
	public class MailProgram
	{
		public int ExitCode;
		public string Output;
		public string Folder;

		/// <summary>part: the program's part folder, e.g. 033_PSAMailbackup.</summary>
		public static MailProgram Run(string part, string mailConfig, IDictionary<string, string> environment, string workFolder, params string[] args)
		{
			// tests/X.Tests/bin/<configuration>/net48 (before shadow copying) → the repository and the configuration built.
			DirectoryInfo testBin = new DirectoryInfo(Path.GetDirectoryName(new Uri(typeof(MailProgram).Assembly.CodeBase).LocalPath));
			// The configuration name is the folder above net48, so the program comes from the same
			// configuration the tests were built with.
			string configuration = testBin.Parent.Name;
			DirectoryInfo root = testBin;
			// Climbs from the test's bin folder until it finds a child folder named part.
			while (!Directory.Exists(Path.Combine(root.FullName, part)))
				root = root.Parent;
			string built = Path.Combine(root.FullName, part, "src", "bin", configuration, "net48");
			// The first .exe in the build folder is taken as the program.
			string exe = Directory.GetFiles(built, "*.exe")[0];

			MailProgram result = new MailProgram();
			result.Folder = Path.Combine(Path.GetTempPath(), "mailprogram-" + Guid.NewGuid().ToString("N"));
			Directory.CreateDirectory(result.Folder);
			foreach (string file in Directory.GetFiles(built))
				File.Copy(file, Path.Combine(result.Folder, Path.GetFileName(file)));
			if (mailConfig != null)
				File.WriteAllText(Path.Combine(result.Folder, "Mail.config"), mailConfig);

			// The arguments are joined with spaces and not quoted, so one string holding several
			// options, as the theories pass, splits into separate arguments.
			ProcessStartInfo start = new ProcessStartInfo("mono", "\"" + Path.Combine(result.Folder, Path.GetFileName(exe)) + "\" " + string.Join(" ", args));
			start.UseShellExecute = false;
			start.RedirectStandardOutput = true;
			start.RedirectStandardError = true;
			start.RedirectStandardInput = true;
			start.WorkingDirectory = workFolder;
			// MONO_IOMAP=all lets Mono resolve paths that use backslashes or differ in case.
			start.EnvironmentVariables["MONO_IOMAP"] = "all";
			if (environment != null)
			{
				foreach (KeyValuePair<string, string> variable in environment)
					start.EnvironmentVariables[variable.Key] = variable.Value;
			}
			using (Process process = Process.Start(start))
			{
				// Closing standard input gives the program end-of-file at once if it reads the
				// console.
				process.StandardInput.Close();
				// Standard error is drained in the background while standard output is read, so
				// neither pipe can fill up and block the program.
				var error = process.StandardError.ReadToEndAsync();
				result.Output = process.StandardOutput.ReadToEnd();
				if (!process.WaitForExit(120000))
				{
					process.Kill();
					throw new TimeoutException(result.Output);
				}
				// Error text is appended after standard output, so assertions on Output see both
				// streams.
				result.Output += error.Result;
				result.ExitCode = process.ExitCode;
			}
			return result;
		}
	}
}
