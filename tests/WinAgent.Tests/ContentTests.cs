/*
 * Tests the remote agent's file handling on the local machine. ContentHandler keeps a storage
 * folder under the dump temp folder. InitStorage creates that folder and the other calls write
 * into it: GetDirectoryContent packs the chosen files into content.zip, and GetMailContent writes
 * an account file and runs the mail backup program found under the work folder. Cleanup removes
 * the folder. FileSender reads a dump's files and folders, and RemoteFileSystemProvider chooses
 * how a dump folder is shared. Every class takes m_temp from ScoutTestBase and shares one serial
 * collection, because MigratorConfig is static.
 */
using System;
using System.Collections.Generic;
using System.Diagnostics;
using System.IO;
using System.Linq;
using ForeignMigratorCore;
using ICSharpCode.SharpZipLib.Zip;
using Xunit;

namespace WinAgent.Tests
{
    [Collection("scout")]
    public class ContentTests : ScoutTestBase
    {
        private readonly ContentHandler m_content = new ContentHandler();

        /// <summary>
        /// Builds a small site tree in which every file holds its own relative path as text, so
        /// pack can check each zip entry's content against its name.
        /// </summary>
        private string site()
        {
            string root = Path.Combine(m_temp, "site");
            foreach (string file in new[] { "httpdocs/index.html", "httpdocs/img/logo.png", "httpdocs/cache/page.html",
                "httpdocs/old.tmp", "logs/access.log", "readme.txt" })
            {
                string path = Path.Combine(root, file);
                Directory.CreateDirectory(Path.GetDirectoryName(path));
                File.WriteAllText(path, file);
            }
            return root;
        }

        private string[] pack(string directory, string[] includes, string[] excludes)
        {
            // Null include or exclude arrays are passed on as null rather than as empty lists.
            string name = m_content.GetDirectoryContent(directory, includes == null ? null : includes.ToList(),
                excludes == null ? null : excludes.ToList(), "", "");
            // The archive name is fixed, and the archive is opened from the storage folder, so
            // InitStorage must run before pack.
            Assert.Equal("content.zip", name);
            using (ZipFile zip = new ZipFile(Path.Combine(m_content.InitStorage(), name)))
            {
                foreach (ZipEntry entry in zip)
                {
                    using (StreamReader reader = new StreamReader(zip.GetInputStream(entry)))
                        Assert.Equal(entry.Name, reader.ReadToEnd());
                }
                // Entry names are sorted ordinally, so the expected arrays can be written in a
                // fixed order.
                return zip.Cast<ZipEntry>().Select(e => e.Name).OrderBy(n => n, StringComparer.Ordinal).ToArray();
            }
        }

        [Fact]
        public void StorageRandomContentAndCleanup()
        {
            string storage = m_content.InitStorage();
            // Storage is the remote subfolder of the dump temp folder.
            Assert.Equal(Path.Combine(MigratorConfig.DumpTempDir, "remote"), storage);
            Assert.True(Directory.Exists(storage));

            string name = m_content.GenerateRandomContent(300000);
            // GenerateRandomContent writes exactly the requested number of bytes and returns the
            // file's name inside storage.
            Assert.Equal(300000, new FileInfo(Path.Combine(storage, name)).Length);

            m_content.Cleanup();
            // Cleanup removes the storage folder itself, not just its files.
            Assert.False(Directory.Exists(storage));
            // Nothing left to clean is no error.
            m_content.Cleanup();
        }

        [Fact]
        public void ADirectorysContentIsPackedIntoContentZip()
        {
            m_content.InitStorage();
            Assert.Equal(new[] { "httpdocs/cache/page.html", "httpdocs/img/logo.png", "httpdocs/index.html", "httpdocs/old.tmp",
                "logs/access.log", "readme.txt" }, pack(site(), null, null));
        }

        [Fact]
        public void IncludesAndExcludesChooseTheFiles()
        {
            string root = site();
            m_content.InitStorage();
            // A folder takes all under it; a wildcard stays in its folder; case is ignored.
            Assert.Equal(new[] { "httpdocs/cache/page.html", "httpdocs/img/logo.png", "httpdocs/index.html", "httpdocs/old.tmp", "readme.txt" },
                pack(root, new[] { "HTTPDOCS", "*.txt" }, null));
            // An exclude wins over an include; either separator stands.
            Assert.Equal(new[] { "httpdocs/img/logo.png", "httpdocs/index.html" },
                pack(root, new[] { "httpdocs" }, new[] { @"httpdocs\cache", "httpdocs/*.tmp" }));
            // A pattern under a folder picks the files there, ? matches a single character so
            // readme.txt is taken, and an empty exclude list excludes nothing.
            Assert.Equal(new[] { "httpdocs/img/logo.png", "readme.txt" },
                pack(root, new[] { "httpdocs/img/*", "readme.???" }, new string[0]));
            // An include that matches nothing gives an empty zip, not an error.
            Assert.Empty(pack(root, new[] { "nothing" }, null));
        }

        [Fact]
        public void AMissingDirectoryEndsInTheScoutsException()
        {
            m_content.InitStorage();
            // A missing directory raises MigratorException rather than a file system exception.
            Assert.Throws<MigratorException>(() => m_content.GetDirectoryContent(Path.Combine(m_temp, "missing"), null, null, "", ""));
        }

        private string backupProgram(string script)
        {
            string work = Path.Combine(m_temp, "work");
            // The handler starts whatever sits at BackupUtils/PSAMailbackup.exe under the work
            // folder, so a shell script is written under that name and made executable with chmod.
            string program = Path.Combine(work, "BackupUtils", "PSAMailbackup.exe");
            Directory.CreateDirectory(Path.GetDirectoryName(program));
            File.WriteAllText(program, "#!/bin/sh\n" + script);
            Process.Start("chmod", "+x \"" + program + "\"").WaitForExit();
            // GetMailContent reads this static setting to find the program.
            MigratorConfig.WorkDirectory = work;
            return program;
        }

        [Fact]
        public void MailContentIsBackedUpByTheMailBackupProgram()
        {
            // The mail backup program's part: it is given the accounts, the dump file and a log
            // folder, and writes the dump.
            backupProgram("echo \"$@\" > \"$(dirname \"$0\")/args\"\n" +
                "for a in \"$@\"; do case \"$a\" in --dump-file=*) echo dump > \"${a#--dump-file=}\";; esac; done\n");
            string storage = m_content.InitStorage();
            // An older domainmail.zip is left in storage, so the assertion below shows that the
            // program's dump replaces it.
            File.WriteAllText(Path.Combine(storage, "domainmail.zip"), "old");

            Assert.Equal("domainmail.zip", m_content.GetMailContent("example.com", new List<string> { "info", "sales" }));

            Assert.Equal("dump\n", File.ReadAllText(Path.Combine(storage, "domainmail.zip")));
            string accounts = File.ReadAllText(Path.Combine(storage, "mail-accounts.xml"));
            // The account file names one domain with Storedname equal to its name, and every
            // account gets an empty password.
            Assert.Equal("<Accounts><Domain Name=\"example.com\" Storedname=\"example.com\"><Account Name=\"info\" Pwd=\"\" />" +
                "<Account Name=\"sales\" Pwd=\"\" /></Domain></Accounts>", accounts);
            string args = File.ReadAllText(Path.Combine(m_temp, "work", "BackupUtils", "args"));
            // The arguments start with the dump file, the account file and storage as the log
            // path, then a --pid= option whose value is not checked.
            Assert.StartsWith(string.Format("--dump-file={0} --account-file={1} --logpath={2} --pid=",
                Path.Combine(storage, "domainmail.zip"), Path.Combine(storage, "mail-accounts.xml"), storage), args);
        }

        [Fact]
        public void AFailedMailBackupEndsInTheScoutsException()
        {
            // The script prints the program's error text and exits with 255, and the handler
            // raises MigratorException carrying that text.
            backupProgram("echo 'Dump file name is not specified' ; exit 255\n");
            m_content.InitStorage();
            MigratorException e = Assert.Throws<MigratorException>(() => m_content.GetMailContent("example.com", new List<string> { "info" }));
            Assert.Contains("Dump file name is not specified", e.Message);

            // With no program under the work folder the start fails, and that too becomes a
            // MigratorException.
            MigratorConfig.WorkDirectory = Path.Combine(m_temp, "nowhere");
            Assert.Throws<MigratorException>(() => m_content.GetMailContent("example.com", new List<string> { "info" }));
        }
    }

    [Collection("scout")]
    public class FileSenderTests : ScoutTestBase
    {
        private readonly FileSender m_sender = new FileSender();

        [Fact]
        public void TheDumpsFilesAndFoldersAreListedAndRead()
        {
            string dump = Path.Combine(m_temp, "2024_01_02_03[1]");
            Directory.CreateDirectory(Path.Combine(dump, "content"));
            File.WriteAllText(Path.Combine(dump, "dump.xml"), "<dump/>");

            Assert.True(m_sender.ExistsDirectory(dump));
            Assert.False(m_sender.ExistsDirectory(Path.Combine(dump, "dump.xml")));
            Assert.True(m_sender.ExistsFile(Path.Combine(dump, "dump.xml")));
            Assert.False(m_sender.ExistsFile(Path.Combine(dump, "content")));
            // DirectoryShortName returns only the last part of the path, with its bracketed
            // counter unchanged.
            Assert.Equal("2024_01_02_03[1]", m_sender.DirectoryShortName(dump));
            // GetFiles and GetDirectories return full paths, and each returns only its own kind of
            // entry.
            Assert.Equal(new[] { Path.Combine(dump, "dump.xml") }, m_sender.GetFiles(dump));
            Assert.Equal(new[] { Path.Combine(dump, "content") }, m_sender.GetDirectories(dump));

            // Streams are shared for reading, so a file can be sent twice at once.
            using (FileStream first = m_sender.GetStream(Path.Combine(dump, "dump.xml")))
            using (StreamReader second = new StreamReader(m_sender.GetStream(Path.Combine(dump, "dump.xml"))))
            {
                // The seven characters written above give a length of 7 bytes.
                Assert.Equal(7, first.Length);
                Assert.Equal("<dump/>", second.ReadToEnd());
            }
        }

        [Fact]
        public void NamesMustBeGiven()
        {
            foreach (Func<string, object> call in new Func<string, object>[] { n => m_sender.ExistsFile(n), n => m_sender.ExistsDirectory(n),
                n => m_sender.DirectoryShortName(n), n => m_sender.GetFiles(n), n => m_sender.GetDirectories(n) })
            {
                // Every query method checks its argument: null throws ArgumentNullException and an
                // empty string throws ArgumentException.
                Assert.Throws<ArgumentNullException>(() => call(null));
                Assert.Throws<ArgumentException>(() => call(""));
            }
        }
    }

    [Collection("scout")]
    public class RemoteFileSystemTests : ScoutTestBase
    {
        private static FileSystemCreationArgs args(string path, ConnectionParameters.TransportType transport)
        {
            // Builds creation arguments with this machine's name as the host and the given
            // transport.
            return new FileSystemCreationArgs
            {
                RemoteNativeDumpDirectory = path,
                ConnectionParameters = new ConnectionParameters { m_HostName = Environment.MachineName, Transport = transport },
            };
        }

        [Fact]
        public void ADumpFolderIsSharedOverSamba()
        {
            RemoteFileSystemProvider provider = new RemoteFileSystemProvider();
            FileSystemSettings settings = provider.CreateFileSystem(args(m_temp, ConnectionParameters.TransportType.Samba));
            // Samba yields SambaFileSystemSettings that keep the given path and transport;
            // ReleaseFileSystem then releases what CreateFileSystem set up.
            Assert.IsType<SambaFileSystemSettings>(settings);
            Assert.Equal(m_temp, settings.PathToDump);
            Assert.Equal(ConnectionParameters.TransportType.Samba, settings.TransportType);
            provider.ReleaseFileSystem(settings);
        }

        [Fact]
        public void HttpsThatCannotBeSetUpFallsBackToSamba()
        {
            // Publishing through IIS fails here (no Windows user accounts, no IIS).
            FileSystemSettings settings = new RemoteFileSystemProvider().CreateFileSystem(args(m_temp, ConnectionParameters.TransportType.Https));
            // When HTTPS publishing can't be set up, CreateFileSystem returns Samba settings for
            // the same path instead of throwing.
            Assert.IsType<SambaFileSystemSettings>(settings);
            Assert.Equal(m_temp, settings.PathToDump);
        }

        [Fact]
        public void AnUnknownTransportIsRefused()
        {
            RemoteFileSystemProvider provider = new RemoteFileSystemProvider();
            // A transport value the provider does not handle throws InvalidOperationException.
            Assert.Throws<InvalidOperationException>(() => provider.CreateFileSystem(args(m_temp, (ConnectionParameters.TransportType)7)));
        }
    }
}
