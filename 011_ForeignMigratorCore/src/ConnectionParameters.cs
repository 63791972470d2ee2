using System;

namespace ForeignMigratorCore
{
    /// <summary>
    /// How the destination reaches the source host for the dump's files.
    /// </summary>
    [Serializable]
    public class ConnectionParameters
    {
        public enum TransportType
        {
            Https,
            Samba
        }

        public string m_HostName;
        public string m_URI;
        public string m_AdminLogin;
        public string m_AdminPassword;

        public TransportType Transport;
    }

    [Serializable]
    public class FileSystemCreationArgs
    {
        public string RemoteNativeDumpDirectory;
        public ConnectionParameters ConnectionParameters;
    }

    /// <summary>
    /// A dump folder as it is shared for the destination, and the transport that shares it.
    /// </summary>
    [Serializable]
    public abstract class FileSystemSettings
    {
        public readonly string PathToDump;
        public readonly ConnectionParameters.TransportType TransportType;

        protected FileSystemSettings(string pathToDump, ConnectionParameters.TransportType transportType)
        {
            PathToDump = pathToDump;
            TransportType = transportType;
        }
    }

    [Serializable]
    public class SambaFileSystemSettings : FileSystemSettings
    {
        public SambaFileSystemSettings(string pathToDump)
            : base(pathToDump, ConnectionParameters.TransportType.Samba)
        {
        }
    }

    /// <summary>
    /// A dump folder published at Uri, readable with Login and Password.
    /// </summary>
    [Serializable]
    public class HttpsFileSystemSettings : FileSystemSettings
    {
        public readonly Uri Uri;
        public readonly string Login;
        public readonly string Password;

        public HttpsFileSystemSettings(string pathToDump, Uri uri, string login, string password)
            : base(pathToDump, ConnectionParameters.TransportType.Https)
        {
            Uri = uri;
            Login = login;
            Password = password;
        }
    }
}
