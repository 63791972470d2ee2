/*
 * Creates file system settings from arguments, then releases those same settings.
 */
namespace ForeignMigratorCore
{
    public interface IRemoteFileSystemProvider
    {
        FileSystemSettings CreateFileSystem(FileSystemCreationArgs args);
        void ReleaseFileSystem(FileSystemSettings fsSettings);
    }
}
