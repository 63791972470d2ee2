using System;
using System.IO;
using ixvarel.Logger;
using Microsoft.Win32;
using Xunit;
using IxLogger = ixvarel.Logger.Logger;

namespace ixvarel.Tests
{
	// getPSAVersion logs what it finds, so this class shares the logger collection.
	[Collection("ixvarel logger")]
	public class ConfigTests
	{
		const string PanelKey = @"SOFTWARE\ZALNOTOR\PSA Config\Config";
		static readonly string Root = Path.Combine(Path.GetTempPath(), "ixvarel-config-" + Guid.NewGuid().ToString("N"));

		static ConfigTests()
		{
			// Mono's machine registry lives in files under this folder; set before the registry is first read.
			Directory.CreateDirectory(Path.Combine(Root, "registry"));
			Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", Path.Combine(Root, "registry"));
		}

		[Fact]
		public void WorkDirectoryRefusesAMissingFolder()
		{
			string dir = Path.Combine(Root, "work");
			Directory.CreateDirectory(dir);
			try {
				Config.WorkDirectory = dir;
				Assert.Equal(dir, Config.WorkDirectory);
				Assert.Throws<DirectoryNotFoundException>(() => Config.WorkDirectory = Path.Combine(dir, "missing"));
				Assert.Equal(dir, Config.WorkDirectory);
			} finally {
				Config.WorkDirectory = null;
			}
			Assert.Equal(Path.GetDirectoryName(typeof(ConfigTests).Assembly.Location), Config.WorkDirectory);
		}

		// Without the key the panel is not looked for; with it, the missing psacommon.dll fails the load.
		[Theory]
		[InlineData(false, "Zalnotor not detected")]
		[InlineData(true, ">>>Zalnotor not detected<<<")]
		public void PanelVersionIsNullWithoutThePanel(bool keyPresent, string logged)
		{
			Assert.Equal(Path.Combine(Root, "registry"), Environment.GetEnvironmentVariable("MONO_REGISTRY_PATH"));
			Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\ZALNOTOR", false);
			if (keyPresent) {
				string panelRoot = Path.Combine(Root, "panel");
				Directory.CreateDirectory(panelRoot);
				using (RegistryKey key = Registry.LocalMachine.CreateSubKey(PanelKey))
					key.SetValue("PRODUCT_ROOT_D", panelRoot);
			}

			TraceMemoryLogWriter trace = new TraceMemoryLogWriter("config-trace");
			IxLogger.AddLogWriter(trace);
			try {
				Assert.Null(Config.getPSAVersion());
				Assert.Equal(logged, Assert.Single(trace.ExtractAll()).Message);
			} finally {
				IxLogger.RemoveLogWriter(typeof(TraceMemoryLogWriter));
				Registry.LocalMachine.DeleteSubKeyTree(@"SOFTWARE\ZALNOTOR", false);
			}
		}
	}
}
