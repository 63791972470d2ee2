/*
 * Builds a backup archive for the chosen clients and domains. DumpSelected checks the directory,
 * selected2Backup adds the owning client of every selected domain, and dumpBackup maps names to
 * database ids through AgentQuickInfo, fills DumpParams and runs a DumpEnv. The progress object
 * holds that DumpEnv and starts it, so its env setter must be called before runAsync. An archive
 * missing after the run is reported as an error.
 */
using System;
using System.Collections;
using System.IO;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using CyteVoMigratorCore;
using psabackup;
using psaobsolete;

namespace CyteVo86
{
  /// <summary>
  /// Every member has an empty body; startTask hands out a fresh instance for each named task.
  /// </summary>
  public class MigratorBackupTask : ITask, IDisposable
  {
    public MigratorBackupTask()
    {
    }

    public void addLog(string name)
    {
    }

    public void Dispose()
    {
    }
  }

  /// <summary>
  /// Progress sink passed to DumpEnv; error, cost, log and cancel callbacks do nothing, so reports
  /// arriving through them are dropped.
  /// </summary>
  public class MigratorBackupTaskProgress : ITaskProgress
  {
    protected DumpEnv m_env;

    public MigratorBackupTaskProgress()
    {
    }

    /// <summary>
    /// Write-only; runAsync dereferences m_env, so calling it before this is set throws a
    /// NullReferenceException.
    /// </summary>
    public DumpEnv env
    {
      set { m_env = value; }
    }

    public void onError(Exception ex)
    {
    }

    protected delegate ITask StartTaskDelegate(string name);

    public ITask startTask(string name)
    {
      return new MigratorBackupTask();
    }

    public void undoCost(UInt64 cost)
    {
    }

    public void addCost(UInt64 cost)
    {
    }

    public void delCost(UInt64 cost)
    {
    }

    public void disableCancel()
    {
    }

    public void addLog(string name)
    {
    }

    /// <summary>
    /// Starts the stored environment directly on the calling thread; no separate task is created
    /// here.
    /// </summary>
    public void runAsync()
    {
      psaobsolete.psa.getInstance();
      m_env.start();
    }

    public void enableCancel()
    {
    }

    public void showError(string message, string details)
    {
    }

    /// <summary>
    /// Every warning gets the answer false.
    /// </summary>
    public bool showWarning(string message, string details)
    {
      return false;
    }
  }

  public class CyteVoDump : IBackupDump
  {
    private AgentQuickInfo m_agentQuickInfo;
    private MigratorBackupTaskProgress m_task;

    public CyteVoDump(AgentQuickInfo agentQuickInfo)
    {
      m_agentQuickInfo = agentQuickInfo;

      m_task = new MigratorBackupTaskProgress();
      // The Jet temporary path is set once, when the dump object is built.
      PSAMySQLDatabase.setJetTemporaryPath(CommonEnv.GetTempPath());
    }

    /// <summary>
    /// Example: clients ["a"] with domains "x.com" (owned by "b") and "y.com" (owned by "a") give
    /// clients ["a","b"] and domains ["x.com","y.com"]; Contains stops an owner from being added
    /// twice, but duplicates already in selectedClients are kept.
    /// </summary>
    private void selected2Backup(ArrayList selectedClients, ArrayList selectedDomains,
      out ArrayList backupClients, out ArrayList backupDomains)
    {
      ArrayList backup_clients = new ArrayList();
      ArrayList backup_domains = new ArrayList();

      foreach (string name in selectedClients)
      {
        backup_clients.Add(name);
      }
      foreach (string name in selectedDomains)
      {
        backup_domains.Add(name);
        string clientName = m_agentQuickInfo.GetClientOfDomain(name);
        if (!backup_clients.Contains(clientName))
        {
          backup_clients.Add(clientName);
        }
      }

      backupClients = backup_clients;
      backupDomains = backup_domains;
    }

    private string dumpBackup(string backupDir, ArrayList backupClients, ArrayList backupDomains,
      BackupSettings backupSettings)
    {
      string curDir = Directory.GetCurrentDirectory();
      // The dump runs with the working directory set to the panel's admin\bin folder. On success
      // it is restored before returning, but a throw from the dump or from the missing-archive
      // check leaves it changed.
      Directory.SetCurrentDirectory(Path.Combine(PsaUtils.getPSAInstallDir(), @"admin\bin"));

      DumpParams dumpParams = new DumpParams();
      dumpParams.m_dumpServerInfo = backupSettings.DumpServerInfo;
      dumpParams.m_nostop = true;
      dumpParams.m_nostop_domain = true;
      dumpParams.m_force = true;

      dumpParams.m_overwriteFile = true;
      // Always true, so the DumpServerInfo setting copied above has no effect; server
      // information is always dumped.
      dumpParams.m_dumpServerInfo = true;
      dumpParams.m_dumpDomains = false;
      dumpParams.m_dumpMail = false;
      dumpParams.m_dumpDB = false;
      dumpParams.m_dumpSkins = false;
      dumpParams.m_dumpAllSb = false;
      // The archive always goes to psaDump.zip inside backupDir, whatever the selection.
      dumpParams.m_dumpFile = Path.Combine(backupDir, "psaDump.zip");
      // The archive path comes from the dump parameters rather than from m_dumpFile directly, and
      // the existence check below uses this same name.
      string targetArcName = dumpParams.arcName();
      Console.WriteLine(Path.GetFullPath(targetArcName));

      ArrayList clients = new ArrayList();
      ArrayList domains = new ArrayList();

      // Names without a database id are logged and skipped, so the dump can cover fewer clients or
      // domains than requested, or none.
      foreach (string client_name in backupClients)
      {
        string Id = m_agentQuickInfo.ClientToId(client_name);
        if (Id == null)
        {
          Logger.Warning(string.Format(
            "DumpWriter::GetDump client ({0}) isn't found in database", client_name)
            );
          continue;
        }
        clients.Add(Id);
      }
      foreach (string domain_name in backupDomains)
      {
        string Id = m_agentQuickInfo.DomainToId(domain_name);
        if (Id == null)
        {
          Logger.Warning(string.Format(
            "DumpWriter::GetDump domain ({0}) isn't found in database", domain_name)
            );
          continue;
        }
        domains.Add(Id);
      }

      dumpParams.m_clients = clients;
      dumpParams.m_domains = domains;

      try
      {
        string logFile = Path.GetTempFileName();
        // DumpEnv is disposed as soon as runAsync returns, so the dump must finish inside that
        // call.
        using (DumpEnv DumpEnv = new DumpEnv(dumpParams, m_task, "warnings.log"))
        {
          m_task.env = DumpEnv;
          m_task.runAsync();
        }
      }
      catch (Exception exception)
      {
        // Any failure while building or running the dump is rewrapped with the archive name; the
        // original exception stays as the inner one.
        throw new MigratorException(string.Format("Error during prepare backup archive ({0})",
          targetArcName), exception);
      }

      // A run that throws nothing still fails here when no archive file was produced.
      if (!File.Exists(targetArcName))
      {
        throw new MigratorException(string.Format("Backup archive not prepared ({0})", targetArcName));
      }

      Directory.SetCurrentDirectory(curDir);

      return targetArcName;
    }

    /// <summary>
    /// Only rejects a null directory and logs it; no files are touched.
    /// </summary>
    public void PreProcessDump(string backupDir)
    {
      if (backupDir == null)
      {
        throw new ArgumentNullException("backupDir");
      }

      Logger.Debug(string.Format(
        "CyteVoDump::PreProcessDump backupDir=({0})", backupDir));
    }

    /// <summary>
    /// Like PreProcessDump, this only checks for null and logs.
    /// </summary>
    public void PostProcessDump(string backupDir)
    {
      if (backupDir == null)
      {
        throw new ArgumentNullException("backupDir");
      }

      Logger.Debug(string.Format(
        "CyteVoDump::PostProcessDump backupDir=({0})", backupDir));
    }

    /// <summary>
    /// Returns the full archive path from dumpBackup; null selection lists throw once
    /// selected2Backup enumerates them.
    /// </summary>
    public string DumpSelected(string backupDir, 
      ArrayList selectedClients, ArrayList selectedDomains,
      BackupSettings backupSettings)
    {
      if (backupDir == null)
      {
        throw new ArgumentNullException("backupDir");
      }

      Logger.Debug(string.Format(
        "CyteVoDump::DumpSelected backupDir=({0})", backupDir));

      ArrayList backupClients, backupDomains;

      selected2Backup(selectedClients, selectedDomains,
        out backupClients, out backupDomains);

      return dumpBackup(backupDir, backupClients, backupDomains, backupSettings);
    }
  }
}
