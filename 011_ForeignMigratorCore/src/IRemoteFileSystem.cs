/*
 * Downloads remote files to local paths and reports a download speed; callers must dispose it.
 */
using System;

namespace ForeignMigratorCore
{
    public interface IRemoteFileSystem : IDisposable
    {
        void DownloadFile(string remotePath, string localPath, bool overwrite, int timeout);
        long GetDownloadSpeed();
    }
}
