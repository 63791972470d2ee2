using System.Collections.Generic;
using System.IO;

namespace ForeignMigratorCore
{
    /// <summary>
    /// The scout's storage for content the destination fetches: files are made in the storage
    /// folder and their names, relative to it, are returned.
    /// </summary>
    public interface IContentHandler
    {
        string InitStorage();
        string GenerateRandomContent(long sizeInBytes);
        string GetDirectoryContent(string directoryName, List<string> includes, List<string> excludes, string user, string password);
        string GetMailContent(string domain, List<string> mailNames);
        void Cleanup();
    }

    /// <summary>
    /// Files and folders of the source host, read by the destination.
    /// </summary>
    public interface IFileSender
    {
        bool ExistsFile(string remoteFileName);
        bool ExistsDirectory(string remoteDirectoryName);
        string DirectoryShortName(string remoteDirectoryName);
        FileStream GetStream(string remoteFileName);
        string[] GetFiles(string remoteDirectoryName);
        string[] GetDirectories(string remoteDirectoryName);
    }

    /// <summary>
    /// Checks that a login and password belong to an administrator of the source host; throws
    /// InvalidUserLoginPasswordException or UserIsNotAdministratorException when not.
    /// </summary>
    public interface ICredentialsChecker
    {
        void CheckCredentials(string user, string password);
    }
}
