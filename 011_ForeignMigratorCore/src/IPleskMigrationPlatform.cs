/*
 * A migrator platform that also reports its Plesk version.
 */
using System;

namespace ForeignMigratorCore
{
    public interface IPleskMigrationPlatform : IMigratorPlatform
    {
        Version PleskVersion
        {
            get;
        }
    }
}
