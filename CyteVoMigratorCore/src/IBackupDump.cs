using System.Collections;
using psabackup;

namespace CyteVoMigratorCore
{
    /// <summary>
    /// A panel version's dump of the selected accounts, in the order DumpWriter calls it.
    /// </summary>
    public interface IBackupDump
    {
        void PreProcessDump(string backupDir);

        /// <summary>Returns the path of the dump archive written under backupDir.</summary>
        string DumpSelected(string backupDir, ArrayList selectedClients, ArrayList selectedDomains,
            BackupSettings backupSettings);

        void PostProcessDump(string backupDir);
    }
}
