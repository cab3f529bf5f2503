using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using Xunit;

namespace Cannoli.UniversalSettings.Tests
{
    /// <summary>
    /// The facade keeps one file for the process; under Mono the user's ApplicationData folder
    /// follows XDG_CONFIG_HOME, pointed here at a fresh folder before the first call.
    /// </summary>
    public class SettingsTests
    {
        private static readonly string Folder = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N"));

        static SettingsTests()
        {
            Environment.SetEnvironmentVariable("XDG_CONFIG_HOME", Folder);
        }

        public double Width { get; set; }

        private static XmlSettingsProvider Reload()
        {
            var provider = new XmlSettingsProvider
            {
                Repository = new SettingsRepository { FileName = Directory.GetFiles(Folder, "*.xml", SearchOption.AllDirectories).Single() }
            };
            provider.Load();
            return provider;
        }

        [Fact]
        public void NameFormStoresAndSaves()
        {
            Settings.Set("Catalog", Catalogs.OfflineCatalog);
            Settings.Set("UpdateFrequency", "2");
            Settings.Save();

            Assert.Equal(Catalogs.OfflineCatalog, Settings.Get("Catalog", Catalogs.BasicCatalog));
            Assert.Equal(2, Settings.Get("UpdateFrequency", 0));
            Assert.Equal("en", Settings.Get("Language", "en"));
            Assert.Equal(Catalogs.OfflineCatalog, Reload().Get("Catalog", Catalogs.BasicCatalog));
        }

        [Fact]
        public void ExpressionFormUsesPropertyName()
        {
            Width = 640.5;
            Settings.Set(() => Width);
            Width = 0;

            Assert.Equal(640.5, Settings.Get(() => Width, 800.0));
            Assert.Equal(640.5, Settings.Get("Width", 0.0));
            Assert.Null(Settings.Get(() => OfflineCatalogFolder, c_default: null));
        }

        public string OfflineCatalogFolder { get; set; }

        [Fact]
        public void SectionFormTakesAnyKey()
        {
            Parallel.For(0, 20, i => Settings.Set("UninstallCommands", $"Suite/{i} Pro+", $"remove {i}"));
            Settings.Set<bool?>("NotificationSubscriptions", "Subscription-Suite", true);
            Settings.Save();

            Assert.Equal("remove 7", Settings.Get("UninstallCommands", "Suite/7 Pro+", string.Empty));
            Assert.True(Reload().Get("NotificationSubscriptions.Subscription-Suite", false));
            Settings.Remove("UninstallCommands", "Suite/7 Pro+");
            Assert.Equal("gone", Settings.Get("UninstallCommands", "Suite/7 Pro+", "gone"));
            Assert.Equal("remove 8", Settings.Get("UninstallCommands", "Suite/8 Pro+", string.Empty));
        }
    }
}
