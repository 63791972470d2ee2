/*
 * A scout that deploys and removes agents by platform ID and supplies remote file systems for
 * dumps.
 */
namespace ForeignMigratorCore
{
    public interface IScout : IScoutBase
    {
        bool DeployAgent(string platformID);
        void RemoveAgent(string platformID);
        IRemoteFileSystem GetRemoteFileSystem(DumpDescription dumpDesc);
    }
}
