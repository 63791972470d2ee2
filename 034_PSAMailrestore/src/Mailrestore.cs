/*
 * Restores mail from a dump archive file and is run from the command line. Main sets up logging
 * and configuration, checks the options, and reads account XML from a file or the console. It then
 * passes the dump and the chosen mail provider to MailMigratorMng.RestoreMessages. Per-account
 * callbacks open and close a task around each account and flush the logged errors and warnings. A
 * help request or any exception caught in Main gives exit code -1, and success gives 0.
 */
using System;
using System.IO;
using System.Diagnostics;

using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using MailMsgMigrMng;
using PsaMailBackupRestoreCommon;
using ixvarel;

using ErrorEventArgs = ForeignMigratorCore.Logger.ErrorEventArgs;
using ErrorEventHandler = ForeignMigratorCore.Logger.ErrorEventHandler;
using Utils = PsaMailBackupRestoreCommon.Utils;

namespace PSAMailrestore
{
	class Mailrestore
	{
		[STAThread]
		static int Main(string[] args)
		{
			try {
				MigratorConfig.WorkDirectory = AppDomain.CurrentDomain.BaseDirectory;
				AssemblyLoader.Init();

				CmdArgsParser cmdArgsParser = new CmdArgsParser(args);
				// The log directory and output format are set before InitLoggers runs, so the
				// loggers start with these values.
				if (cmdArgsParser.Contains("--logpath")) {
					Utils.LogDirectory = cmdArgsParser["--logpath"];
				}
				Utils.m_FormatOutput = cmdArgsParser.Contains("--formatoutput");
				Utils.InitLoggers();
				Logger.Debug("PSAMailRestore started with command line arguments", String.Join(" ", args));
				Utils.LoadConfig();

				// This check runs after logging and configuration are loaded, so a help request
				// still sets up logs, and it returns -1 just as an error does.
				if (args.Length == 0 || cmdArgsParser[0] == "-h" || cmdArgsParser[0] == "--help") {
					usage();
					return -1;
				}

				// Giving --dump without --dump-file gets its own message; giving neither option
				// falls through to the generic missing-option error below.
				if (cmdArgsParser.Contains("--dump") && !cmdArgsParser.Contains("--dump-file")) {
					throw new MigratorException("PSAMailRestore utility doesn't support restore from extracted mail content. Only restore from mail dump archive is supported. Please specify --dump-file option to specify path to dump file that should be used for restore.");
				}
				if (!cmdArgsParser.Contains("--dump-file")) {
					throw new MigratorException("Dump file name is not specified. Please specify --dump-file option.");
				}

				// The path is resolved against the current directory, so the logged path and the
				// checked path are both absolute.
				string dumpFileName = Path.GetFullPath(cmdArgsParser["--dump-file"]);
				Logger.Debug("Dump file", dumpFileName);
				if (!File.Exists(dumpFileName)) {
					throw new MigratorException(string.Format("Dump file '{0}' does not exist.", dumpFileName));
				}

				if (cmdArgsParser.Contains("--pid")) {
					// A non-numeric pid makes Int32.Parse throw, and an unknown pid makes
					// GetProcessById throw; either one reaches the outer catch and returns -1.
					int nPid = Int32.Parse(cmdArgsParser["--pid"]);
					Process parentProcess = Process.GetProcessById(nPid);
					parentProcess.EnableRaisingEvents = true;
					if (parentProcess != null) {
						parentProcess.Exited += new EventHandler(parentProcess_Exited);
					}
				}

				string accountInfo = null;
				if (cmdArgsParser.Contains("--account-file")) {
					using (StreamReader sr = new StreamReader(cmdArgsParser["--account-file"])) {
						accountInfo = sr.ReadToEnd();
					}
				}

				if (accountInfo == null) {
					Utils.ReportWarning("Accounts are not given. Please enter valid accounts information manually:", null);
					accountInfo = Utils.ReadXmlFromConsole();
				}

				// The converted text may be null, and in that case SetMailAccounts is skipped
				// below.
				accountInfo = PsaMailBackupRestoreCommon.Utils.ConvertAccountInfo(accountInfo);

				MailMigratorMng mailMigratorMng = new MailMigratorMng();
				if (accountInfo != null) {
					mailMigratorMng.SetMailAccounts(accountInfo);
				}

				mailMigratorMng.m_OnBackupMailAccountContentStart = new OnBackupMailAccountContentStart(backupMailAccountContentStart);
				mailMigratorMng.m_OnBackupMailAccountContentEnd = new OnBackupMailAccountContentEnd(backupMailAccountContentEnd);

				Logger.Debug("Restore started");
				try {
					// The comparison ignores case, so a configured "imap4" is kept as it stands;
					// any other default makes the provider come from Plesk.
					string sMailProvider = String.Compare(MailMigratorConfig.DefaultRestoreProvider, "IMAP4", true) == 0 ?
						MailMigratorConfig.DefaultRestoreProvider : Utils.GetMailProviderInfoFromPlesk();
					Utils.SetMailProviderInfoFromPlesk(sMailProvider);

					mailMigratorMng.RestoreMessages(dumpFileName, sMailProvider);

					// The dump is deleted only after RestoreMessages returns without throwing, and
					// a failed delete is only logged, so the exit code stays 0.
					if (cmdArgsParser.Contains("--deletedump")) {
						try {
							Logger.Debug("delete dump file by user request", dumpFileName);
							File.Delete(dumpFileName);
						} catch (Exception e) {
							Logger.Error(string.Format("Cannot delete dump file '{0}' [{1}].", dumpFileName, e.Message), e.ToString());
						}
					}
				}
				finally {
					// This runs even when the restore throws, before the outer catch reports the
					// error.
					Logger.Debug("Restore finished");
				}
            } catch (Exception e) {
				Msc.HandleException(e, false, true);	//be sure that the exception is handled at least once
				Utils.ReportError(e.Message, null);
				Utils.ReportError("Exit with error", null);
				return -1;
			}
            return 0;
		}

		private static void parentProcess_Exited(Object sender, EventArgs e)
		{
			// ParentProcess was killed by user => kill mail_restore process
			// Kill ends the process at once, so no finally block or "Restore finished" log runs.
			Process.GetCurrentProcess().Kill();
		}

		private static void usage()
		{
			ConsoleWriteUTF8("Plesk mail content restore utility.\n");
			ConsoleWriteUTF8("Usage:\n");
			ConsoleWriteUTF8("\t --dump-file=<path_to_dump_file>\t\t- Path to mail dump archive file\n");
			ConsoleWriteUTF8("\t[--logpath=<path_to_log>]\t- Path to store log files\n");
			ConsoleWriteUTF8("\t[--account-file=<path_to_file>]\t- Path to account file\n");
			ConsoleWriteUTF8(string.Empty);
		}

		/// <summary>
		/// Reports each processed error and marks it canceled; it is attached only while an
		/// account's errors are flushed.
		/// </summary>
		static void errorEventHandler(System.Object sender, ErrorEventArgs args)
		{
			Utils.ReportError(args.Error.Message, args.Error.ToString());
			args.Canceled = true;
		}

		static void warningEventHandler(System.Object sender, ErrorEventArgs args)
		{
			Utils.ReportWarning(args.Error.Message, args.Error.ToString());
			args.Canceled = true;
		}

		static void backupMailAccountContentStart(MailMigratorMng Sender, CMailAccount account)
		{
			// The same "Backup of" label is passed to EndTast when the account ends.
			Utils.StartTast("Backup of " + account.DisplayName);
		}

		static void backupMailAccountContentEnd(MailMigratorMng Sender, CMailAccount account)
		{
			// The handlers are attached only for this flush. Removing them with new delegate
			// instances works because delegate equality compares the target and the method.
			Logger.OnError += new ErrorEventHandler(errorEventHandler);
			Logger.OnWarning += new ErrorEventHandler(warningEventHandler);
			try {
				Logger.ProcessRegisteredErrors();
				Logger.ProcessRegisteredWarnings();
				Logger.CloseSession();
			} catch (Exception e) {
				// A failure while processing or closing the session is logged instead of escaping
				// the callback.
				Logger.Error(e.Message, e.ToString());
			} finally {
				Logger.OnError -= new ErrorEventHandler(errorEventHandler);
				Logger.OnWarning -= new ErrorEventHandler(warningEventHandler);
			}
			Utils.EndTast("Backup of " + account.DisplayName);
		}

		/// <summary>
		/// Console text goes through Utils.ReportNone rather than being written to Console
		/// directly.
		/// </summary>
		private static void ConsoleWriteUTF8(string str)
		{
			Utils.ReportNone(str);
		}

	}
}
