/*
 * Runs the migration tool's entry point in-process by reflection and checks its exit code,
 * standard output and standard error for argument errors, an unknown option, registry access and
 * database failures. Registry keys live in Mono's file-backed registry, in a temporary folder set
 * once per process, and each test deletes the tool's settings key in its constructor.
 * WriteDatabaseSettings fills the core's settings key, encrypting the credentials with the core's
 * own encryption class, and RunLogged adds a trace listener so the core's log lines can be
 * checked.
 */
using System;
using System.Diagnostics;
using System.IO;
using System.Reflection;
using Microsoft.Win32;
using SOLTAVIK.Helm.Core;
using Xunit;

namespace HelmMigrationTool.Tests
{
    // Helm's registry keys (Mono's registry, in a folder of this run), the core's cached connection
    // string, the console and the trace listeners are shared: these tests run one after another.
    [Collection("Helm registry")]
    public class HelmMigrationToolTests : IDisposable
    {
        /// <summary>
        /// The key the tool reads its InstallationPath from; it is deleted before each test.
        /// </summary>
        const string ToolSettings = @"SOFTWARE\WebHostAutomation\Helm4\SystemSettings";
        /// <summary>
        /// The key the core reads its database connection settings from.
        /// </summary>
        const string CoreSettings = @"SOFTWARE\FenreNex\Helm4\SystemSettings";

        static HelmMigrationToolTests()
        {
            // A path set from outside is kept; otherwise a new temporary folder is set in the
            // static constructor, before any test touches Registry.
            if (Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH") == null)
            {
                string registry = Path.Combine(Path.GetTempPath(), "helmtool-" + Guid.NewGuid().ToString("N"));
                Directory.CreateDirectory(registry);
                Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);
            }
        }

        /// <summary>
        /// Per-test folder, deleted recursively in Dispose.
        /// </summary>
        readonly string m_dir = Path.Combine(Path.GetTempPath(), "helm4-" + Guid.NewGuid().ToString("N"));

        public HelmMigrationToolTests()
        {
            Directory.CreateDirectory(m_dir);
            // false means no exception when the key is already absent.
            Registry.LocalMachine.DeleteSubKeyTree(ToolSettings, false);
        }

        public void Dispose()
        {
            Directory.Delete(m_dir, true);
        }

        /// <summary>Runs Program.Main; returns its exit code, standard output and standard error.</summary>
        static (int code, string output, string error) Run(params string[] args)
        {
            // Main is non-public and static and is loaded by assembly-qualified name; the true
            // argument makes a missing type throw instead of returning null.
            MethodInfo main = Type.GetType("HelmMigrationTool.Program, HelmMigrationTool", true)
                .GetMethod("Main", BindingFlags.NonPublic | BindingFlags.Static);
            // The console writers are swapped for StringWriters and restored in finally, even when
            // Main throws.
            TextWriter stdout = Console.Out, stderr = Console.Error;
            StringWriter output = new StringWriter(), error = new StringWriter();
            Console.SetOut(output);
            Console.SetError(error);
            try
            {
                // The tests expect Main to catch its errors and return a code; an exception
                // escaping Main would arrive wrapped in TargetInvocationException.
                int code = (int)main.Invoke(null, new object[] { args });
                return (code, output.ToString(), error.ToString());
            }
            finally
            {
                Console.SetOut(stdout);
                Console.SetError(stderr);
            }
        }

        /// <summary>The core's database settings pointing at this machine, where no SQL Server listens.</summary>
        static void WriteDatabaseSettings()
        {
            Assembly core = typeof(Domain).Assembly;
            Type encryption = core.GetType("SOLTAVIK.Helm.Core.AsymmetricEncryption", true);
            const BindingFlags members = BindingFlags.Public | BindingFlags.NonPublic | BindingFlags.Static | BindingFlags.Instance;
            object[] keys = new object[2];
            // GenerateKeyPairs fills its two out parameters through the keys array: keys[0]
            // encrypts the credentials below, and keys[1] is stored as PrivateKey.
            Assert.True((bool)encryption.GetMethod("GenerateKeyPairs", members).Invoke(null, keys));
            object encrypter = Activator.CreateInstance(encryption, true);
            MethodInfo encrypt = encryption.GetMethod("Encrypt", members);
            // Value 0 of the enum type of Encrypt's third parameter, passed as the rsa argument.
            object rsa = Enum.ToObject(encrypt.GetParameters()[2].ParameterType, 0);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(CoreSettings))
            {
                key.SetValue("PrivateKey", keys[1]);
                key.SetValue("DBConnectionType", "SQL");
                // Username and password are stored encrypted with keys[0], for the core to read
                // back with the stored PrivateKey.
                key.SetValue("DBUsername", encrypt.Invoke(encrypter, new object[] { "helm", keys[0], rsa }));
                key.SetValue("DBPassword", encrypt.Invoke(encrypter, new object[] { "secret", keys[0], rsa }));
                key.SetValue("DBServer", "127.0.0.1");
                key.SetValue("DBName", "Helm");
            }
        }

        /// <summary>Runs with the core's log lines caught.</summary>
        static (int code, string output, string error, string log) RunLogged(params string[] args)
        {
            StringWriter log = new StringWriter();
            // The listener joins the process-wide Trace list and is removed in finally so that
            // later tests do not log into it.
            TextWriterTraceListener listener = new TextWriterTraceListener(log);
            Trace.Listeners.Add(listener);
            try
            {
                var (code, output, error) = Run(args);
                return (code, output, error, log.ToString());
            }
            finally
            {
                Trace.Listeners.Remove(listener);
            }
        }

        /// <summary>
        /// Each case gives the expected start of standard error, then the arguments: no arguments,
        /// or an option without its value, gives the same error, and a non-numeric value for
        /// --mime-types gives FormatException.
        /// </summary>
        [Theory]
        [InlineData("System.Exception: Error: not enough arguments.")]
        [InlineData("System.Exception: Error: not enough arguments.", "--decrypt-password")]
        [InlineData("System.Exception: Error: not enough arguments.", "--virtual-directories")]
        [InlineData("System.Exception: Error: not enough arguments.", "--default-documents")]
        [InlineData("System.Exception: Error: not enough arguments.", "--error-documents")]
        [InlineData("System.Exception: Error: not enough arguments.", "--mime-types")]
        [InlineData("System.FormatException", "--mime-types", "example.com")]
        public void ArgumentErrorsEndWithExitCodeOneOnStandardError(string expected, params string[] args)
        {
            var (code, output, error) = Run(args);
            Assert.Equal(1, code);
            Assert.Equal("", output);
            Assert.StartsWith(expected, error);
        }

        [Fact]
        public void AnUnknownOptionDoesNothing()
        {
            // An unrecognized option returns 0 and writes nothing to either stream.
            Assert.Equal((0, "", ""), Run("--list"));
        }

        [Fact]
        public void DecryptPasswordPrintsWhatTheHiddenKeyGives()
        {
            // The key list is a placeholder: the decryption fails inside and gives the empty text.
            Assert.Equal((0, "", ""), Run("--decrypt-password", "MDEAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAAA="));
        }

        [Fact]
        public void GacInstallWithoutHelmsKeyCannotReadTheRegistry()
        {
            // The tool's key was deleted in the constructor, so there is no installation path to
            // read.
            var (code, _, error) = Run("--gac-install");
            Assert.Equal(1, code);
            Assert.StartsWith("System.Exception: Unable To Access System Registry", error);
        }

        [Fact]
        public void GacInstallRefusesAnInstalledCoreOfAnotherVersion()
        {
            string bin = Path.Combine(m_dir, "Bin");
            Directory.CreateDirectory(bin);
            File.Copy(typeof(Domain).Assembly.Location, Path.Combine(bin, "SOLTAVIK.Helm.Core.dll"));
            Registry.LocalMachine.CreateSubKey(ToolSettings).SetValue("InstallationPath", m_dir);

            var (code, output, error) = Run("--gac-install");

            Assert.Equal(1, code);
            Assert.Equal("", output);
            Assert.StartsWith("System.Exception: Error: Helm version '1.0.0.0' is not supported", error);
        }

        [Fact]
        public void DomainsInfoWithoutTheDatabaseGivesAnEmptyTree()
        {
            // Account 1's domains and sub-accounts are both asked for; the core logs each failed
            // query and hands back an empty collection.
            WriteDatabaseSettings();

            var (code, output, error, log) = RunLogged("--domains-info");

            // The failed queries are only logged, so the run still succeeds and writes an empty
            // DomainsInfo document.
            Assert.Equal(0, code);
            Assert.StartsWith("<?xml", output);
            Assert.EndsWith("<DomainsInfo />", output);
            Assert.Equal("", error);
            Assert.Contains("OnlineServiceEngine.GetOnlineServices: The stored procedure OnlineServicesGet failed", log);
            Assert.Contains("AccountEngine.GetAccounts: The stored procedure AccountsGet failed", log);
        }

        [Fact]
        public void ADomainTheCoreCannotReadEndsTheRun()
        {
            WriteDatabaseSettings();

            // Asks for the MIME types of domain 7, which the core cannot load without a database.
            var (code, output, error, log) = RunLogged("--mime-types", "7");

            Assert.Equal(1, code);
            Assert.Equal("", output);
            // The run ends with a NullReferenceException on standard error and exit code 1, after
            // the core has logged the failed query.
            Assert.StartsWith("System.NullReferenceException", error);
            Assert.Contains("OnlineServiceEngine.GetOnlineService: The stored procedure OnlineServiceGet failed", log);
        }
    }
}
