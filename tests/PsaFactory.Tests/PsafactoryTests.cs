using System;
using System.IO;
using Xunit;

namespace PsaFactory.Tests
{
    [Collection("panel registry")]
    public class PsafactoryTests
    {
        [Fact]
        public void WithoutThePanelNoFactoryIsLoaded()
        {
            // Mono's registry in an empty folder of this run: the panel's key is not there.
            string registry = Path.Combine(Path.GetTempPath(), "psafactory-" + Guid.NewGuid().ToString("N"));
            Directory.CreateDirectory(registry);
            Environment.SetEnvironmentVariable("MONO_REGISTRY_PATH", registry);

            ApplicationException e = Assert.Throws<ApplicationException>(() => Psafactory.psa);
            Assert.Equal("Cannot load psa factory [Plesk not found!]", e.Message);
            Assert.Equal("Plesk not found!", e.InnerException.Message);
        }
    }
}
