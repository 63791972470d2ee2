/*
 * Command-line entry point that backs up mail account content, either to a single dump file or to
 * a dump folder. Main sets up the work directory, assembly loading, argument parsing, logging and
 * configuration, then checks the dump options. It reads the accounts XML from a file or from the
 * console and passes it to MailMigratorMng, along with callbacks that run at the start and end of
 * each account. The end callback attaches error and warning handlers to the logger only while it
 * flushes the errors and warnings collected for that account. Main returns 0 on success and -1 on
 * a help request or on any exception.
 */
using System;
using System.IO;
using ForeignMigratorCore.Logger;
using ForeignMigratorCore;
using MailMsgMigrMng;
using PsaMailBackupRestoreCommon;
using System.Diagnostics;
using ixvarel;
using ErrorEventArgs = ForeignMigratorCore.Logger.ErrorEventArgs;
using ErrorEventHandler = ForeignMigratorCore.Logger.ErrorEventHandler;

namespace PSAMailbackup
{
    class MailBackup
    {
        [STAThread]
        static int Main(string[] args)
        {
            int retval = 0;

            try
            {
                // The executable's own folder becomes the work directory, not the process's
                // current directory.
                MigratorConfig.WorkDirectory = AppDomain.CurrentDomain.BaseDirectory;

                ixvarel.AssemblyLoader.Init();

                CmdArgsParser cp = new CmdArgsParser(args);

                // The log path and the format flag are both set before InitLoggers runs.
                if (cp.Contains("--logpath"))
                {
                    PsaMailBackupRestoreCommon.Utils.LogDirectory = cp["--logpath"];
                }

                Utils.m_FormatOutput = cp.Contains("--formatoutput");

                Utils.InitLoggers();
                Logger.Debug("PSAMailBackup.exe started with command line arguments", String.Join(" ", args));

                Utils.LoadConfig();

                // The help check runs after logging and config are loaded, so even a help request
                // logs its command line. The length test comes first, so cp[0] is never read when
                // there are no arguments.
                if (args.Length == 0 || cp[0] == "-h" || cp[0] == "--help")
                {
                    usage();
                    return -1;
                }

                // At least one dump option is required. If both are given, the dump file wins,
                // because the non-empty dump is tested first at the backup call.
                if (!cp.Contains("--dump-file") && !cp.Contains("--dump"))
                {
                    throw new MigratorException("Dump file name is not specified. Please specify --dump-file option.");
                }

                String dump = null;
                String oldDump = null;

                if (cp.Contains("--dump-file"))
                {
                    dump = Path.GetFullPath(cp["--dump-file"]);
                    Logger.Debug("Dump file", dump);
                }
                
                // With the older folder option, an existing directory must be empty. A missing one
                // is allowed, and CreateDirectory creates it together with the MailMigrator
                // subfolder. For example, --dump=bk backs up into the full path of bk plus
                // \MailMigrator.
                if (cp.Contains("--dump"))
                {
                    PsaMailBackupRestoreCommon.Utils.ReportWarning("Usage of option --dump is not recommended. Use --dump-file option instead.", null);

                    oldDump = Path.GetFullPath(cp["--dump"]);

                    if (Directory.Exists(oldDump))
                    {
                        if (Directory.GetFiles(oldDump).Length > 0 || Directory.GetDirectories(oldDump).Length > 0)
                        {
                            throw new MigratorException(String.Format("Dump directory '{0}' must be empty!", oldDump));
                        }
                    }

                    oldDump = Path.Combine(oldDump, "MailMigrator");

                    if (!Directory.Exists(oldDump))
                    {
                        Directory.CreateDirectory(oldDump);
                    }

                    Logger.Debug("Dump folder", oldDump);
                }

                if (cp.Contains("--pid"))
                {
                    // A non-numeric pid, or a pid with no running process, throws here and ends in
                    // the outer catch with -1.
                    int pid = Int32.Parse(cp["--pid"]);

                    Process parentProcess = Process.GetProcessById(pid);
                    // Exited is only raised when EnableRaisingEvents is true.
                    parentProcess.EnableRaisingEvents = true;
                    parentProcess.Exited += new EventHandler(parentProcess_Exited);
                }

                String accountsInfo = null;

                if (cp.Contains("--account-file"))
                {
                    using (StreamReader s = new StreamReader(cp["--account-file"]))
                    {
                        accountsInfo = s.ReadToEnd();
                    }
                }

                String providerName = null;
                if(cp.Contains("--provider"))
                    providerName = cp["--provider"];

                // Without --account-file, the XML is read interactively from the console.
                if (accountsInfo == null)
                {
                    Utils.ReportWarning("Accounts are not given. Please enter valid accounts information manually:", null);
                    accountsInfo = Utils.ReadXmlFromConsole();
                }

                accountsInfo = Utils.ConvertAccountInfo(accountsInfo);

                MailMigratorMng messageMng = new MailMigratorMng();
                messageMng.SetMailAccounts(accountsInfo);

                messageMng.m_OnBackupMailAccountContentStart = new OnBackupMailAccountContentStart(backupMailAccountContentStart);
                messageMng.m_OnBackupMailAccountContentEnd = new OnBackupMailAccountContentEnd(backupMailAccountContentEnd);

                Logger.Debug("Backup started");
                try
                {
                    // An explicit --provider is used as given. Otherwise the configured default is
                    // used only if it equals IMAP4, ignoring case; any other default is replaced
                    // by the provider reported by Plesk.
                    if(providerName == null)
                    {
                        if(String.Compare(MailMigratorConfig.DefaultBackupProvider, "IMAP4", true) == 0)
                            providerName = MailMigratorConfig.DefaultBackupProvider;
                        else
                            providerName = Utils.GetMailProviderInfoFromPlesk();
                    }
                    
                    Utils.SetMailProviderInfoFromPlesk(providerName);

                    if (!String.IsNullOrEmpty(dump))
                    {
                        messageMng.BackupMessages(dump, providerName);
                    }
                    else if (!String.IsNullOrEmpty(oldDump))
                    {
                        messageMng.BackupMessagesToFolder(oldDump, providerName);
                    }
                }
                finally
                {
                    // This runs even when the backup throws; the exception then continues to the
                    // outer catch.
                    Logger.Debug("Backup finished");
                }

                retval = 0;
            }
            catch (Exception e)
            {
                // Any exception from setup, parsing or the backup ends here. Its message is
                // reported and the exit code becomes -1.
                Msc.HandleException(e, false, true);
                
                Utils.ReportError(e.Message, null);
                Utils.ReportError("Exit with error", null);
                retval = -1;
            }

            return retval;
        }

        static void parentProcess_Exited(object sender, EventArgs e)
        {
            // The process is killed at once when the watched parent exits, so the return code and
            // pending finally blocks of Main are skipped.
            Process.GetCurrentProcess().Kill();
        }

        public static void usage()
        {
            // All usage text goes through Utils.ReportNone rather than directly to the console.
            ConsoleWriteUT8("Plesk mail content backup utility.\n");

            ConsoleWriteUT8("Usage:\n");
            ConsoleWriteUT8("\t --dump-file=<path_to_dump_file>\t\t- Path to store mail archive dump file\n");
            ConsoleWriteUT8("\t[--logpath=<path_to_log>]\t- Path to store log files\n");
            ConsoleWriteUT8("\t[--account-file=<path_to_file>]\t- Path to account file\n");

            ConsoleWriteUT8("");
        }

        private static void errorEventHandler(object sender, ErrorEventArgs args)
        {
            // This handler is attached only during backupMailAccountContentEnd. It reports both
            // the short message and the full exception text, then sets Canceled on the event
            // arguments.
            Utils.ReportError(args.Error.Message, args.Error.ToString());
            args.Canceled = true;
        }

        private static void warningEventHandler(object sender, ErrorEventArgs args)
        {
            Utils.ReportWarning(args.Error.Message, args.Error.ToString());
            args.Canceled = true;
        }

        private static void backupMailAccountContentStart(MailMigratorMng Sender, CMailAccount account)
        {
            // The task label must match the one passed to EndTast in the end callback.
            Utils.StartTast("Backup of " + account.DisplayName);
        }

        private static void backupMailAccountContentEnd(MailMigratorMng Sender, CMailAccount account)
        {
            // The handlers are added fresh for each account and removed in the finally block, so
            // they do not pile up across accounts. Removing with a new delegate works because
            // delegates compare equal by target and method.
            Logger.OnError += new ErrorEventHandler(errorEventHandler);
            Logger.OnWarning += new ErrorEventHandler(warningEventHandler);

            try
            {
                try
                {
                    Logger.ProcessRegisteredErrors();
                    Logger.ProcessRegisteredWarnings();

                    Logger.CloseSession();
                }
                catch (Exception e)
                {
                    // Failures while flushing or closing the session are logged and swallowed, so
                    // EndTast below still runs for this account.
                    Logger.Error(e.Message, e.ToString());
                }
            }
            finally
            {
                Logger.OnError -= new ErrorEventHandler(errorEventHandler);
                Logger.OnWarning -= new ErrorEventHandler(warningEventHandler);
            }

            Utils.EndTast("Backup of " + account.DisplayName);
        }

        public static void ConsoleWriteUT8(String str)
        {            
            Utils.ReportNone(str);
        }
    }
}
