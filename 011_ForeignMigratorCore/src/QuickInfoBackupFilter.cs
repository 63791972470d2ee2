/*
 * A plain enum, not a flag set, of backup filter choices; None (0) is its default value.
 */
namespace ForeignMigratorCore
{
    public enum QuickInfoBackupFilter
    {
        None = 0,
        OnlyMail = 1,
        OnlyHosting = 2,
        ConfigurationDump = 3,
        SettingsAndStructureDump = 4,
    }
}
