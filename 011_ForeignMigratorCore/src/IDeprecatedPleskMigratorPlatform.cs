namespace ForeignMigratorCore
{
    /// <summary>
    /// A Plesk version the migrator detects but no longer migrates from.
    /// </summary>
    public interface IDeprecatedPleskMigratorPlatform : IPleskMigrationPlatform
    {
    }
}
