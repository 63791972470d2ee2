using System;
using System.Diagnostics;
using System.IO;
using System.Text;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;

namespace psadumpagent
{
    /// <summary>
    /// Runs the mail backup program (PSAMailbackup.exe in WorkDirectory) for the accounts of a
    /// domain, one run at a time: start it, then wait for it.
    /// </summary>
    public static class PSAMailBackupRestoreStarter
    {
        private const string c_backupProgram = "PSAMailbackup.exe";
        private const string c_accountFileName = "mail-accounts.xml";

        private static Process s_process;
        private static string s_description;
        private static StringBuilder s_output;

        /// <summary>Folder of the mail backup program.</summary>
        public static string WorkDirectory { get; set; }

        /// <summary>
        /// Writes the accounts XML into workDirectory and starts the backup of their mail into
        /// dumpFile; the program logs into workDirectory and ends when this process ends.
        /// </summary>
        public static void StartMailContentBackup(string description, string accountsXml, string workDirectory, string dumpFile)
        {
            Directory.CreateDirectory(workDirectory);
            string accountFile = Path.Combine(workDirectory, c_accountFileName);
            File.WriteAllText(accountFile, accountsXml);

            ProcessStartInfo info = new ProcessStartInfo(Path.Combine(WorkDirectory, c_backupProgram),
                string.Format("\"--dump-file={0}\" \"--account-file={1}\" \"--logpath={2}\" --pid={3}",
                    dumpFile, accountFile, workDirectory, Process.GetCurrentProcess().Id));
            info.WorkingDirectory = WorkDirectory;
            info.UseShellExecute = false;
            info.CreateNoWindow = true;
            info.RedirectStandardOutput = true;
            info.RedirectStandardError = true;

            Logger.Debug(description, info.FileName + " " + info.Arguments);
            StringBuilder output = new StringBuilder();
            Process process = new Process();
            process.StartInfo = info;
            process.OutputDataReceived += (sender, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            process.ErrorDataReceived += (sender, e) => { if (e.Data != null) lock (output) output.AppendLine(e.Data); };
            process.Start();
            process.BeginOutputReadLine();
            process.BeginErrorReadLine();

            s_process = process;
            s_description = description;
            s_output = output;
        }

        /// <summary>
        /// Waits for the program started last; a run that ends with an exit code other than 0
        /// throws, with what it printed.
        /// </summary>
        public static void WaitForExit()
        {
            if (s_process == null)
                throw new InvalidOperationException("Mail backup is not started");

            Process process = s_process;
            s_process = null;
            using (process)
            {
                process.WaitForExit();
                string output;
                lock (s_output)
                    output = s_output.ToString();
                Logger.Debug(string.Format("{0} finished with exit code {1}", s_description, process.ExitCode), output);
                if (process.ExitCode != 0)
                    throw new MigratorException(string.Format("{0} failed with exit code {1}: {2}", s_description, process.ExitCode, output));
            }
        }
    }
}
