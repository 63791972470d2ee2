/*
 * Tests PSAConfig against a registry kept under a temporary folder, and tests Log's console output
 * by redirecting the process's standard output. RegistryFixture prepares the registry once for the
 * shared "registry" collection, so PSAConfigTests and LogTests never run in parallel, and both see
 * the Debug value written before PSAConfig first reads it. PSAConfigTests write values under the
 * config key and read them back through PSAConfig's properties, or set properties and read the
 * key. One test deletes the whole key and recreates it afterwards so later tests can still open
 * it. LogTests swap file descriptor 1 for a temporary file around each logged call.
 */
using System;
using System.IO;
using System.Runtime.InteropServices;
using Microsoft.Win32;
using psacommon;
using Xunit;

namespace psacommon.Tests
{
	// Points Mono's file-backed HKLM at a temp folder and sets Debug before PSAConfig's static
	// constructor runs; Log reads PSAConfig.DebugMode, so its tests share this collection.
	public class RegistryFixture : IDisposable
	{
		public const string ConfigKey = @"SOFTWARE\Zalnotor\PSA Config\Config";
		/// <summary>
		/// A new GUID on each run keeps separate test runs from sharing registry files.
		/// </summary>
		readonly string dir = Path.Combine(Path.GetTempPath(), "psacommon-reg-" + Guid.NewGuid().ToString("N"));

		public RegistryFixture()
		{
			Directory.CreateDirectory(dir);
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", dir);
			// Debug = 1 is the value DebugIsReadOnceAtStart expects PSAConfig to have read.
			using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ConfigKey))
				key.SetValue("Debug", 1);
		}

		public void Dispose()
		{
			// Failures to delete the folder are ignored so cleanup cannot fail the run.
			try { Directory.Delete(dir, true); } catch (IOException) { }
		}
	}

	[CollectionDefinition("registry")]
	public class RegistryCollection : ICollectionFixture<RegistryFixture> { }

	[Collection("registry")]
	public class PSAConfigTests
	{
		static RegistryKey Config()
		{
			// CreateSubKey opens the key writable and recreates it if a test has deleted it.
			return Registry.LocalMachine.CreateSubKey(RegistryFixture.ConfigKey);
		}

		[Fact]
		public void DebugIsReadOnceAtStart()
		{
			// Setting Debug to 0 after the first read still leaves DebugMode true, which shows the
			// value is cached.
			Assert.True(PSAConfig.DebugMode);
			using (RegistryKey key = Config())
				key.SetValue("Debug", 0);
			Assert.True(PSAConfig.DebugMode);
		}

		[Fact]
		public void ValuesComeFromConfigKey()
		{
			// 2 should read back as SpamFilterModes.User. MaxSpamThreads is removed to show that a
			// missing number reads as 0. ProductAdminDirectory is PRODUCT_ROOT_D joined with
			// admin.
			using (RegistryKey key = Config()) {
				key.SetValue("SpamFilterMode", 2);
				key.SetValue("MaxSpamMailSize", 512000);
				key.DeleteValue("MaxSpamThreads", false);
				key.SetValue("SpamFilterUserConfigsPath", "/srv/spam/users");
				key.SetValue("PRODUCT_ROOT_D", "/opt/panel");
				key.SetValue("HTTPD_VHOSTS_D", "/var/www/vhosts");
			}
			Assert.Equal(SpamFilterModes.User, PSAConfig.SpamFilterMode);
			Assert.Equal(512000, PSAConfig.MaxSpamSize);
			Assert.Equal(0, PSAConfig.MaxSpamThreads);
			Assert.Equal("/srv/spam/users", PSAConfig.SpamFilterUserConfigsPath);
			Assert.Equal(Path.Combine("/opt/panel", "admin"), PSAConfig.ProductAdminDirectory);
			Assert.Equal("/var/www/vhosts", PSAConfig.VHostsRootDirectory);

			// Setters write straight back to the key: Both is stored as 3, and UpdateURI is stored
			// under UPDATER_CONFIG_URL.
			PSAConfig.SpamFilterMode = SpamFilterModes.Both;
			PSAConfig.UpdateURI = "http://updates.example.test/";
			using (RegistryKey key = Config()) {
				Assert.Equal(3, key.GetValue("SpamFilterMode"));
				Assert.Equal("http://updates.example.test/", key.GetValue("UPDATER_CONFIG_URL"));
			}
		}

		[Fact]
		public void MissingKeyGivesDefaultsOrWrappedError()
		{
			// With the key gone, numeric and enum settings fall back to 0 or Disabled and optional
			// strings to null. ProductRootDirectory instead throws an Exception that wraps the
			// cause.
			Registry.LocalMachine.DeleteSubKeyTree(RegistryFixture.ConfigKey);
			try {
				Assert.Equal(SpamFilterModes.Disabled, PSAConfig.SpamFilterMode);
				Assert.Equal(0, PSAConfig.MaxSpamSize);
				Assert.Null(PSAConfig.SpamFilterUserConfigTemplateFile);
				Exception e = Assert.Throws<Exception>(() => PSAConfig.ProductRootDirectory);
				Assert.StartsWith("Unable get product directory", e.Message);
				Assert.NotNull(e.InnerException);
			} finally {
				// Recreates the key empty so later tests can open it; the values it held are not
				// restored.
				Config().Close();
			}
		}

		[Fact]
		public void PerlDirectoryFollowsCurrentVersion()
		{
			// PerlDirectory is read from the default value of the subkey named by CurrentVersion.
			using (RegistryKey perl = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ActiveState\ActivePerl")) {
				perl.SetValue("CurrentVersion", "822");
				using (RegistryKey ver = perl.CreateSubKey("822"))
					ver.SetValue("", "/opt/perl");
			}
			Assert.Equal("/opt/perl", PSAConfig.PerlDirectory);
		}
	}

	// Log's console output goes through Console.OpenStandardOutput, i.e. file descriptor 1, so the
	// tests point that descriptor at a file for the call. The event log part is Windows-only.
	[Collection("registry")]
	public class LogTests
	{
		/// <summary>
		/// POSIX calls used to swap descriptor 1 itself, since replacing Console.Out would not
		/// catch writes made through the raw standard output stream.
		/// </summary>
		[DllImport("libc", SetLastError = true)] static extern int open(string path, int flags, int mode);
		[DllImport("libc")] static extern int dup(int fd);
		[DllImport("libc")] static extern int dup2(int fd, int fd2);
		[DllImport("libc")] static extern int close(int fd);

		/// <summary>
		/// Returns whatever is written to descriptor 1 while action runs. dup(1) keeps the real
		/// stdout, and dup2 puts the temp file in its place. The finally restores the saved
		/// descriptor even if action throws. Console.Out is flushed first so pending text does not
		/// leak into the capture.
		/// </summary>
		static string Capture(Action action)
		{
			string file = Path.GetTempFileName();
			Console.Out.Flush();
			int saved = dup(1);
			int fd = open(file, 1 | 0x200, 0); // O_WRONLY | O_TRUNC
			Assert.True(fd >= 0 && saved >= 0);
			dup2(fd, 1);
			close(fd);
			try {
				action();
			} finally {
				dup2(saved, 1);
				close(saved);
			}
			// The file is read as UTF-8 so the accented é in the expected text compares equal.
			string text = File.ReadAllText(file, System.Text.Encoding.UTF8);
			File.Delete(file);
			return text;
		}

		[Fact]
		public void ResultAlwaysPrintsAndErrorOnlyWhenOutToConsole()
		{
			// 9000 characters checks that a long message is written whole. Info, Warning and a
			// null Result message add nothing to the expected text.
			string big = new string('x', 9000);
			string nl = Console.Out.NewLine;
			try {
				Assert.Equal("r\u00e9sultat 7" + nl + big + nl, Capture(() => {
					Log.Result("r\u00e9sultat {0}", 7);
					Log.Write(LogType.Result, big);
					Log.Write(LogType.Info, "info");
					Log.Write(LogType.Warning, "warning");
					Log.Write(LogType.Result, (string)null);
				}));
				// An Error line reaches the console only while OutToConsole is true. The finally
				// restores the flag because it is static and would otherwise carry into other
				// tests.
				Assert.Equal("failed" + nl, Capture(() => Log.Write(LogType.Error, "failed")));
				Log.OutToConsole = false;
				Assert.Equal("", Capture(() => Log.Write(LogType.Error, "failed")));
			} finally {
				Log.OutToConsole = true;
			}
		}

		[Fact]
		public void ExceptionPrintsMessagesOfInnerChain()
		{
			// The inner message holds {0} with no arguments, which checks that it is printed
			// literally. Each inner exception adds a tab-indented line.
			Exception ex = new Exception("outer", new InvalidOperationException("inner {0}", new Exception("root")));
			string nl = Console.Out.NewLine;
			string expected = "outer" + nl + "\tinner {0}" + nl + "\troot" + nl;
			Assert.Equal(expected, Capture(() => Log.Write(LogType.Result, ex)));
			Assert.Equal(expected, Capture(() => Log.Write(LogType.Error, ex)));
		}
	}
}
