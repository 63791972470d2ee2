using System;
using System.IO;
using ForeignMigratorCore;
using Plesk86MigratorPlatform;
using WindowsInstaller;
using Xunit;
using Deprecated = PleskDeprecatedMigratorPlatform.PleskDeprecatedMigratorPlatform;

namespace Plesk86.Tests
{
	// The registry, the Installer stand-in's products and the migrator's logger are static: one
	// collection for this project.
	[Collection("plesk86 panel")]
	public class PlatformTests
	{
		// The scout asks each platform PlatformDetected and takes the agent through GetAgent.
		[Fact]
		public void WithoutThePanelNeitherPlatformIsDetected()
		{
			Panel.Remove();
			IPleskMigrationPlatform plesk86 = new Plesk86MigratorPlatformimpl();
			Assert.False(plesk86.PlatformDetected);
			Assert.Null(plesk86.PleskVersion);
			Assert.Throws<MigratorException>(() => plesk86.GetAgent(Guid.NewGuid()));

			IPleskMigrationPlatform deprecated = new Deprecated();
			Assert.False(deprecated.PlatformDetected);
			Assert.Null(deprecated.PleskVersion);
			Assert.Throws<NotSupportedException>(() => deprecated.GetAgent(Guid.NewGuid()));
			Assert.Throws<NotSupportedException>(() => deprecated.AgentVersion);
		}

		// Plesk 8.6 as far as it can be installed here: the panel's key, psacommon.dll in its
		// admin/bin and an 8.6 product (packed version 0x08060000) in the Installer stand-in.
		// psacommon reads the product list, then hands the installer to Marshal.ReleaseComObject,
		// which Mono refuses for an object that is not a COM object: the version stays unknown.
		[Fact]
		public void AnInstalledPlesk86IsNotFoundUnderMono()
		{
			Panel.Install();
			File.Copy(typeof(psacommon.PSAUtils).Assembly.Location,
				Path.Combine(Panel.ProductRoot, "admin", "bin", "psacommon.dll"), true);
			string[] product = { "{420FF3A6-FF3D-4B04-A9F2-896B2692EFB7}", "{0F6A0086-0000-0000-0000-000000000086}", (0x08060000).ToString() };
			InstallerClass.Products.Add(product);
			try
			{
				ArgumentException refused = Assert.Throws<ArgumentException>(() => psacommon.PSAUtils.getPSAVersion());
				Assert.Equal("o", refused.ParamName);

				IPleskMigrationPlatform plesk86 = new Plesk86MigratorPlatformimpl();
				Assert.Null(plesk86.PleskVersion);
				Assert.False(plesk86.PlatformDetected);
				Assert.False(new Deprecated().PlatformDetected);
			}
			finally
			{
				InstallerClass.Products.Remove(product);
			}
		}
	}
}
