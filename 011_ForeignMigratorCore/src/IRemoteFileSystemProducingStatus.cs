/*
 * A remote file system that can also hand out a status producer.
 */
namespace ForeignMigratorCore
{
    public interface IRemoteFileSystemProducingStatus : IRemoteFileSystem
    {
        IStatusProducer GetStatusProducer();
    }
}
